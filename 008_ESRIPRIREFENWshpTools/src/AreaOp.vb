Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework


''' <summary>
''' COM-visible parameter operation that writes the area of the supplied polygon, converted to the
''' unit named by the field's UNITS parameter, into the field value.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<Guid("3859afe1-55cc-4eca-aa5d-5d29d1daab7f")> _
<ProgId("ESRI.PRIREFEN.WSHPTools.AreaOp")> _
Public Class AreaOp
    Implements IWSHParamOp

#Region "COM GUIDs"
	' These  GUIDs provide the COM identity for this class 
	' and its COM interfaces. If you change them, existing 
	' clients will no  longer be able to access the class.
    Public Const ClassId As String = "3859afe1-55cc-4eca-aa5d-5d29d1daab7f"
    Public Const InterfaceId As String = "71b8843a-9071-4438-92eb-4790bc4425ba"
	Public Const EventsId As String = "fe5cd5a4-98a9-4808-867e-10c3210aaee6"
#End Region

    ''' <summary>
    ''' evaluate the parameter and put data into the polygon that is matched pPolygon.
    ''' </summary>
    ''' <param name="pApField"></param>
    ''' <param name="pRaster"></param>
    ''' <param name="pZonalRaster"></param>
    ''' <param name="pPolygon"></param>
    ''' <param name="dSupportingData">Provides information on the polyon that are being calculated such as Area  if additional data are needed</param>
    ''' <returns>0 success; 1 fail (it writes to the log file; the ErrorMSG is in SupportingData with key MSG) </returns>
    ''' <remarks></remarks>
    Public Function Evaluate(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, _
                            ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, _
                            Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                            Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, _
                            Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing, _
                            Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim iStatus As Short = 0
        Dim ErrorMSG As String = Nothing

        Try
            ' The incoming message is kept, and each new message is appended on its own line so
            ' earlier messages from the same run are not lost.
            ErrorMSG = dSupportingData.GetValueString("MSG", "")

            Dim dparams As New dCollection
            Dim sUnits As String = pApField.GetAdditionalParams.GetValueString("UNITS", "")

            ' With no UNITS value, the factor stays 1.0 and the area is stored in squared
            ' coordinate units.
            Dim dAreaUnitConvertor As Double = 1.0
            Dim dMyUnitConvertor As UnitConvertor = Nothing
            If sUnits <> "" Then
                '' needs to get the unit convert factor from sp.XYUnit factory code, 
                '  then need to convert area unit to sUnit.
                Dim pSpatialref = pPolygon.SpatialReference() 'as projectedcoordinatesystem
                ' -1.0 marks that no coordinate unit was found. It is checked after the type
                ' tests, which leave it unchanged for an unknown coordinate system or a missing
                ' unit.
                Dim dUnitConvertor As Double = -1.0
                If pPolygon Is Nothing = False Then
                    pSpatialref = pPolygon.SpatialReference
                    dUnitConvertor = -1.0
                    If pSpatialref Is Nothing = False Then
                        dMyUnitConvertor = New UnitConvertor
                        ' Select Case True runs only the first branch whose TypeOf test is true.
                        Select Case True
                            Case TypeOf (pSpatialref) Is IProjectedCoordinateSystem Or _
                                 TypeOf (pSpatialref) Is IProjectedCoordinateSystem2 Or _
                                 TypeOf (pSpatialref) Is IProjectedCoordinateSystem3
                                '' from proj to meter
                                Dim pProjectedCoordinateSystem As IProjectedCoordinateSystem = pSpatialref
                                Dim pLinearUnit As ILinearUnit = pProjectedCoordinateSystem.CoordinateUnit
                                If pLinearUnit Is Nothing = False Then
                                    dUnitConvertor = pLinearUnit.MetersPerUnit
                                End If
                            Case TypeOf (pSpatialref) Is IGeographicCoordinateSystem Or TypeOf (pSpatialref) Is IGeographicCoordinateSystem2
                                Dim pGeographicCoordinateSystem As IGeographicCoordinateSystem = pSpatialref
                                Dim pAngularUnit As IAngularUnit = pGeographicCoordinateSystem.CoordinateUnit
                                If pAngularUnit Is Nothing Then
                                Else
                                    ' An angular unit has no metres-per-unit factor, so the
                                    ' area cannot be converted and the unit is treated as not set.
                                    dUnitConvertor = -1.0
                                End If

                            Case TypeOf (pSpatialref) Is IUnknownCoordinateSystem
                                dUnitConvertor = -1.0
                        End Select
                    End If

                    If dUnitConvertor = -1.0 Then
                        If ErrorMSG = "" Then
                            ErrorMSG = "XY coordinate unit for the polygon is not set."
                        Else
                            ErrorMSG = ErrorMSG & vbCrLf & "XY coordinate unit for the polygon is not set."
                        End If
                        iStatus = 1
                        Exit Try
                    End If
                End If
                ' Trimmed and upper-cased so that codes like " km2" and "Km2" still match.
                Dim tempUnitCode As String = Trim(UCase(sUnits))
                Select Case tempUnitCode
                    Case "KM2"
                        dAreaUnitConvertor = dUnitConvertor * dMyUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.KM)
                    Case "M2"
                        dAreaUnitConvertor = dUnitConvertor
                    Case "HECTARE"
                        ' 0.01 squared is 0.0001, which turns square metres into hectares.
                        dAreaUnitConvertor = dUnitConvertor * 0.01
                    Case "MI2"
                        dAreaUnitConvertor = dUnitConvertor * dMyUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.Mile)
                    Case "FT2"
                        dAreaUnitConvertor = dUnitConvertor * dMyUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.Foot)
                    Case "ACRE"
                        ' Squared, this gives the acres-per-square-metre factor.
                        dAreaUnitConvertor = dUnitConvertor * 0.0157194147473753
                    ' An unhandled unit adds a message and exits before the area is written.
                    ' iStatus is set to 1 so callers see the failure.
                    Case Else
                        dAreaUnitConvertor = 1.0
                        iStatus = 1
                        If ErrorMSG = "" Then
                            ErrorMSG = "Conversion to unit """ & sUnits & """ is not handled by the program.  No unit conversion was performed for the parameter " & pApField.TagName & "."
                        Else
                            ErrorMSG = ErrorMSG & vbCrLf & "Conversion to unit """ & sUnits & """ is not handled by the program.  No unit conversion was performed for the parameter " & pApField.TagName & "."
                        End If
                        Exit Try
                End Select
                dMyUnitConvertor = Nothing
            End If

            Dim pArea As IArea
            pArea = pPolygon
            ''set the polygon area as default (include no data)
            pApField.Value = pArea.Area * dAreaUnitConvertor * dAreaUnitConvertor ''2010-11-18
        Catch ex As Exception
            ApConfigBasic.write2Log("AreaOp.execute,-129 " & ex.Message, False)
            If ErrorMSG = "" Then
                ErrorMSG = "Error when computing parameter " & pApField.TagName & ": " & ex.ToString() & "."
            Else
                ErrorMSG = ErrorMSG & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.ToString() & "."
            End If
            dSupportingData.SetValue(ErrorMSG, "MSG")
            iStatus = 1
        End Try

        ' The message is written back on every path, including the early exits, so callers always
        ' find the key MSG.
        dSupportingData.SetValue(ErrorMSG, "MSG")
        Return iStatus
    End Function

	Public Function GetGlobalParameter(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, _
                            Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                            Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                            Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, _
                            Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter

    End Function


End Class
