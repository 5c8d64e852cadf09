' Measures the length of a line feature taken from the supporting-data collection and stores it as
' the value of a parameter field, converting it to a requested unit when one is given. Evaluate
' reads the feature, the program manager and the running message text from the collection. It
' measures the shape and derives a factor from the coordinate system's unit to the unit named by
' the field's "UNITS" additional parameter. It then writes the product as a string. Messages build
' up in the "MSG" entry, which the Finally block writes back. The return code is 0 on success and
' 1 on failure.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.DataSourcesGDB

''' <summary>
''' COM registration: the Guid attribute matches ClassId below, and ClassInterfaceType.None exposes
''' the object to COM only through the interfaces it implements, here IWSHParamOp.
''' </summary>
<Guid("eef8ad9d-32cc-4c5f-b6d1-1229597eac29"), _
ClassInterface(ClassInterfaceType.None), _
ProgId("ESRI.PRIREFEN.WSHPTools.LineLengthLineOp")> _
Public Class LineLengthLineOp
    Implements IWSHParamOp

#Region "COM GUIDs"
    Public Const ClassId As String = "eef8ad9d-32cc-4c5f-b6d1-1229597eac29"
    Public Const InterfaceId As String = "2d4b4bdd-d224-4bb1-a01b-4d4a60e00534"
    Public Const EventsId As String = "80f9199c-c209-4392-b889-b960e5c0a173"
#End Region

#Region "Class Instance Declarations"
    ''' <summary>
    ''' Reassigned from the "PROGMGR" entry on each Evaluate call, and still holds that reference
    ''' after the call returns.
    ''' </summary>
    Private pApProgmgr As ApProgworkMgr
#End Region

    ''' <summary>
    ''' Needs dSupportingData to hold an IFeature under "LFEATURE" and a program manager under
    ''' "PROGMGR"; the raster, zonal raster, polygon and messages arguments are not read here.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApFramework.ApField, _
                             ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, _
                             Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                             Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, _
                             Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing, _
                             Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing _
                             ) As Short
        Dim sMsg As String, sErrorMsg As String
        Dim iRet As Short, iLine As Short, iErrorFlag As Short, iErrorLine As Short
        Dim pUnitConvertor As UnitConvertor

        Try
            ' iLine records how far the method got; the Catch block puts it in the error text as
            ' "line= n", so each number marks a stage of the calculation.
            iLine = 0
            Dim pApLayers As ApLayers = pApField.ApLayers

            iLine = 1
            iRet = 0
            iErrorFlag = 0
            ' Earlier messages are kept, and every new message is appended after a line break
            ' rather than replacing them.
            sMsg = CStr(dSupportingData.GetValueString("MSG"))
            Dim pLineFeat As IFeature = CType(dSupportingData.GetValue("LFEATURE"), IFeature)

            iLine = 2
            pApProgmgr = CType(dSupportingData.GetValue("PROGMGR"), ApProgworkMgr)
            '-- Set utility class 
            Dim pApUtils As ApUtils = pApProgmgr.pUtils

            iLine = 3
            ' If the feature's shape cannot be cast to ICurve, for example a point, the cast
            ' throws and the Catch block reports the failure with iLine 3.
            Dim pLineGeo As ICurve = CType(pLineFeat.ShapeCopy, ICurve)
            Dim pSpatRef As ISpatialReference
            Dim pLinearUnit As ILinearUnit, pAngularUnit As IAngularUnit
            ' Holds a Double despite its prefix; it stays 0 for an empty geometry, so an empty
            ' line writes "0".
            Dim iLineLength As Double = 0.0

            ' When the shape is Nothing, the field is left unchanged and Evaluate still returns 0.
            If Not pLineGeo Is Nothing Then
                If Not pLineGeo.IsEmpty Then
                    ' Planar length in the units of the geometry's own coordinate system.
                    iLineLength = pLineGeo.Length
                End If

                iLine = 9
                Dim pExtractParams As New ExtractParams
                With pApField.GetAdditionalParams()
                    Dim sUnit As String, iConvert As Double = 1.0#

                    sUnit = CStr(.GetValueString("UNITS"))
                    ' With no UNITS parameter, iConvert stays 1 and the length goes out in native
                    ' coordinate units.
                    If sUnit <> "" Then
                        ' -1 acts as a sentinel for "coordinate unit unknown". It survives when
                        ' the spatial reference is Nothing, when it is an unknown coordinate
                        ' system, when its unit is Nothing or when it matches no case below.
                        iConvert = -1.0#
                        pSpatRef = pLineGeo.SpatialReference
                        iConvert = -1
                        If Not pSpatRef Is Nothing Then
                            pUnitConvertor = New UnitConvertor
                            Select Case True
                                Case TypeOf pSpatRef Is IProjectedCoordinateSystem, _
                                     TypeOf pSpatRef Is IProjectedCoordinateSystem2, _
                                     TypeOf pSpatRef Is IProjectedCoordinateSystem3
                                    ' MetersPerUnit turns native lengths into metres; a projected
                                    ' system in units of 0.3048 m gives a 1000-unit line as 304.8
                                    ' m before the target-unit factor is applied.
                                    pLinearUnit = (CType(pSpatRef, IProjectedCoordinateSystem)).CoordinateUnit
                                    If Not pLinearUnit Is Nothing Then
                                        iConvert = pLinearUnit.MetersPerUnit
                                    End If

                                Case TypeOf pSpatRef Is IGeographicCoordinateSystem, _
                                     TypeOf pSpatRef Is IGeographicCoordinateSystem2
                                    pAngularUnit = (CType(pSpatRef, IGeographicCoordinateSystem)).CoordinateUnit
                                    If Not pAngularUnit Is Nothing Then
                                        ' Angular units are not lengths, so the geodesic length is taken in metres.
                                        If Not pLineGeo.IsEmpty Then
                                            Dim pSRFactory As ISpatialReferenceFactory = New SpatialReferenceEnvironment
                                            Dim pMeterUnit As ILinearUnit = CType(pSRFactory.CreateUnit(CInt(esriSRUnitType.esriSRUnit_Meter)), ILinearUnit)
                                            ' The geodesic length in metres replaces the planar
                                            ' length, which would be in angular units; iConvert is
                                            ' then set to 1 because the value is already in
                                            ' metres.
                                            iLineLength = CType(pLineGeo, IPolycurveGeodetic).LengthGeodetic(esriGeodeticType.esriGeodeticTypeGeodesic, pMeterUnit)
                                        End If
                                        iConvert = 1.0#
                                    End If

                                Case TypeOf pSpatRef Is IUnknownCoordinateSystem
                                    iConvert = -1.0#

                            End Select


                        End If

                        ' On the sentinel the method returns 1 without writing the field, and the
                        ' Finally block still stores the warning in "MSG".
                        If iConvert = -1.0# Then
                            If sMsg = "" Then
                                sMsg = "XY coordinate unit for the line layer is not set."
                            Else
                                sMsg = sMsg & vbNewLine & "XY coordinate unit for the line layer is not set."
                            End If
                            iRet = 1
                            Return iRet
                        End If

                        'Get conversion from meters to specific unit
                        Select Case Trim(UCase(sUnit))
                            ' The unit is trimmed and upper-cased first, so " km" and "Km" both
                            ' match; the metres-per-unit factor is multiplied by the converter's
                            ' factor for the target unit.
                            Case "KM" : iConvert = iConvert * pUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.KM)
                            Case "M" : iConvert = iConvert
                            Case "MI" : iConvert = iConvert * pUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.Mile)
                            Case "FT" : iConvert = iConvert * pUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.Foot)
                            ' The unknown-unit branch also drops the metres-per-unit factor, so a
                            ' projected length stays in native units, while a geodesic length
                            ' stays in metres.
                            Case Else
                                iConvert = 1.0
                                If sMsg = "" Then
                                    sMsg = "Conversion to unit " & Chr(34) & sUnit & Chr(34) & _
                                        " is not handled by the program.  No unit conversion was performed for the parameter " & pApField.TagName & "."
                                Else
                                    sMsg = sMsg & vbNewLine & "Conversion to unit " & Chr(34) & sUnit & _
                                        Chr(34) & " is not handled by the program.  No unit conversion was performed for the parameter " & pApField.TagName & "."

                                End If
                                ' An unrecognised unit is reported, and the unconverted length is
                                ' written.
                        End Select
                        pUnitConvertor = Nothing
                    End If
                    ' Written as text with CStr; for example, a 1000-unit line with 0.3048 metres
                    ' per unit and "M" requested is stored as "304.8".
                    pApField.Value = CStr(iLineLength * iConvert)
                End With

            End If


        Catch ex As Exception
            ' The message names the parameter's tag and the last stage reached, so a failure can
            ' be traced to a step of the calculation.
            If iErrorFlag = 0 Then
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & _
                                        " for the local watershed: " & ex.Message & " line= " & iLine & "."
                Else
                    sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & iLine & "."
                End If
            End If
            iRet = 1
        Finally
            If sErrorMsg <> "" Then sMsg = sMsg & vbNewLine & sErrorMsg
            ' Runs after the early return and after errors as well, so the caller always gets the
            ' accumulated text back under "MSG".
            dSupportingData.SetValue(sMsg, "MSG")
        End Try

        ' iRet is 0 unless the unit check or the Catch block set it to 1.
        Evaluate = iRet
    End Function

    Private Function IWSHParamOp_Evaluate(ByRef pApField As ApFramework.ApField, ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements ESRI.PRIREFEN.WshpTools.IWSHParamOp.Evaluate
        ' The explicit interface member only forwards its arguments to the public Evaluate, so
        ' both entry points behave the same.
        Return Evaluate(pApField, pRaster, pZonalRaster, pPolygon, dSupportingData, messages)
    End Function

    Public Function GetGlobalParameter(ByRef pApField As ApFramework.ApField, Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                                  Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                                  Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, _
                                  Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing _
                        ) As Short


    End Function

    Private Function IWSHParamOp_GetGlobalParameter(ByRef pApField As ApFramework.ApField, Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing) As Short Implements ESRI.PRIREFEN.WshpTools.IWSHParamOp.GetGlobalParameter
        ' Forwards to the public GetGlobalParameter with the same arguments.
        Return GetGlobalParameter(pApField, pRaster, pZonalRaster, pPolygon, dSupportingData)
    End Function
End Class
