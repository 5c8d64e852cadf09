' Post-processes 3D flowline geometry and exports one feature's parameter values into an Excel
' worksheet. SmoothZCurve builds a new Z-aware polyline from a curve's vertices, replacing every
' rise in Z along the line with a flat or linearly descending stretch. ExportData opens a workbook
' through Excel interop, saves it under a new name, and fills a named sheet with the feature's
' workspace path, table name and ApFields values. It relies on GetFieldRowColumn to map each field
' to a target cell and number format, taken either from the field's own parameters or from a fixed
' tag-to-cell table.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro

Imports System.Windows.Forms

Partial Public Class ApConfigWSHP
    Inherits ApConfig

    ''' <summary>
    ''' Key that GetFieldRowColumn looks up in a field's additional parameters to get its Excel
    ''' number format.
    ''' </summary>
    Public Const WshDispFormat As String = "FORMAT"

#Region "smooth z of selected flowline elements"
    ''' <summary>
    ''' Returns True with the new polyline in pSmoothCurve, or False with the exception text
    ''' appended to strMsg. Vertices are never reordered, so the output keeps the input's X/Y order.
    ''' </summary>
    Public Shared Function SmoothZCurve(ByVal pCurve As ICurve, ByRef pSmoothCurve As ICurve, Optional ByRef strMsg As String = "") As Boolean
        Try

            Dim pStLineSmooth As ICurve
            Dim pIpointcolsm As IPointCollection
            Dim pLineTput As IPointCollection
            Dim pPointY As IPoint
            Dim pPointy1 As IPoint
            Dim pPointy1_j As IPoint

            ' The output starts empty and Z-aware so that the Z values written below are kept on
            ' the added points.
            pLineTput = New Polyline
            CType(pLineTput, IZAware).ZAware = True

            'Initail value
            pStLineSmooth = pCurve
            pIpointcolsm = pStLineSmooth

            Dim dzs As Double
            Dim dzs1 As Double
            Dim dzs2 As Double = 0

            Dim pz As Double
            Dim dly As Double
            Dim ysum As Double
            Dim dly_j As Double
            Dim Yn As Double
            Dim ToYn As Double
            Dim Lnm As Double
            Dim j As Double

            Dim i As Double
            Dim Lstep As Double
            Dim Vlen As Double
            Dim Vzinc As Double

            Dim pdisCollect As dCollection

            Dim vrfpoints As Double
            Dim vrpoints As Double
            Dim lSt As Double
            Dim lenCurve As Double
            Dim lp As Double
            Dim tem As Double
            Dim dlx As Double
            Dim dly1 As Double

            vrfpoints = pIpointcolsm.PointCount
            strMsg = ""

            i = 0

            ' Assigning to i inside the loop lets a whole uphill run be consumed at once. Next i
            ' then resumes at the vertex that ended the run.
            For i = 0 To vrfpoints - 1
                pPointY = pIpointcolsm.Point(i)
                pLineTput.AddPoint(pPointY)
                If i < vrfpoints - 1 Then
                    pPointy1 = pIpointcolsm.Point(i + 1) 'next vertex


                    ' Only a rise triggers smoothing. Flat or falling steps keep their vertices as
                    ' they are.
                    If pPointy1.Z > pPointY.Z Then
                        'Search for the lowest point sequenced by X and Y
                        pPointy1_j = pPointy1
                        ' If the scan finishes without Exit For, j ends one past the last index.
                        ' With i at the second-to-last vertex, the loop body never runs and j is i
                        ' + 2. In both cases j - 1 is the last vertex.
                        For j = i + 2 To vrfpoints - 1
                            pPointy1_j = pIpointcolsm.Point(j)
                            If pPointy1_j.Z < pPointY.Z Then
                                Exit For
                            End If
                        Next j


                        ' No lower vertex exists after the rise, so every remaining vertex is
                        ' flattened to the current Z. A last vertex whose Z equals the current Z
                        ' falls through to the Else branch instead.
                        If pPointy1_j.Z > pPointY.Z Then
                            For k = i + 1 To j - 1
                                pPointy1 = pIpointcolsm.Point(k)
                                pPointy1.Z = pPointY.Z
                                pLineTput.AddPoint(pPointy1)
                            Next

                        Else
                            'Add to collection
                            pdisCollect = New ESRI.PRIREFEN.ApFramework.dCollection
                            dzs1 = 0
                            ' Builds the running planar (X/Y only) distance from vertex i to each
                            ' vertex k, keyed by the index string. dzs1 ends as the distance from
                            ' i to j - 1.
                            For k = i + 1 To j - 1
                                dlx = pIpointcolsm.Point(k).X - pIpointcolsm.Point(k - 1).X
                                dly1 = pIpointcolsm.Point(k).Y - pIpointcolsm.Point(k - 1).Y
                                dzs = Math.Sqrt(dlx ^ 2 + dly1 ^ 2)
                                dzs1 = dzs1 + dzs
                                pdisCollect.Add(dzs1, Str(k))
                            Next k

                            For k = i + 1 To j - 1
                                pPointy1 = pIpointcolsm.Point(k)
                                dzs = CType(pdisCollect.GetValue(Str(k)), Double)
                                ' A vertex at zero distance from vertex i is left out of the
                                ' output, so duplicate points are dropped here.
                                If dzs <> 0 Then

                                    ' Linear drop proportional to distance, reaching vertex j's Z
                                    ' at j - 1. For example, with current Z 10, Z_j 8 and running
                                    ' distances 5 and 10, the two vertices get 9 and 8.
                                    vrpoints = pPointY.Z - (pPointY.Z - pPointy1_j.Z) / dzs1 * dzs
                                    pPointy1.Z = vrpoints
                                    pLineTput.AddPoint(pPointy1)
                                End If
                            Next k
                        End If

                        ' Vertex j itself is added unchanged on the next pass of the outer loop.
                        i = j - 1
                    End If

                End If
            Next i

            pSmoothCurve = pLineTput

            Return True
        Catch ex As Exception
            strMsg = strMsg & " " & vbCrLf & "SmoothZCurve error " & ex.Message
            Return False
        End Try

    End Function
#End Region

#Region "ExportData"
    ''' <summary>
    ''' Works on a saved copy: the template is opened and immediately saved as sWorkSheetSaved
    ''' before any cell is written. Errors go to exmessage. A missing worksheet is reported with a
    ''' message box instead.
    ''' </summary>
    Public Shared Sub ExportData(ByRef pFeature As IFeature, ByRef sExcelWorkbook As String, ByRef cApFields As ESRI.PRIREFEN.ApFramework.ApFields, ByRef sWorkSheet As String, ByRef sWorkSheetSaved As String, Optional ByRef exmessage As String = "")

        Dim oXLApp As Microsoft.Office.Interop.Excel.Application
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim pApField As ESRI.PRIREFEN.ApFramework.ApField
        Dim sPath As String
        Dim sTable As String

        Try
            'get PGDB path and table name
            With CType(pFeature.Table, ESRI.ArcGIS.Geodatabase.IDataset)
                sPath = .Workspace.PathName
                sTable = .Name
            End With

            'open excel workbook and sheet
            Try
                ' Failure to create the Excel COM object is treated as Excel being absent. The sub
                ' exits without touching anything else.
                oXLApp = New Microsoft.Office.Interop.Excel.ApplicationClass
            Catch ex As Exception
                exmessage = "Microsoft Excel is not installed on the computer."
                Exit Sub
            End Try
            oXLApp.Visible = True
            System.Windows.Forms.Application.DoEvents()
            oWorkbook = oXLApp.Workbooks.Open(sExcelWorkbook)
            oWorkbook.SaveAs(sWorkSheetSaved)

            'check if worksheetname exists and export fields if it does
            Dim worksheetcount As Int16
            Dim w As Int16
            worksheetcount = oWorkbook.Sheets.Count
            w = 0
            Dim ok As Int16
            ok = 0
            For w = 1 To worksheetcount
                oSheet = oWorkbook.Sheets.Item(w)
                ' The sheet name comparison ignores case and surrounding spaces.
                If Trim(UCase(oSheet.Name)) = Trim(UCase(sWorkSheet)) Then
                    ok = -1
                End If
            Next
            ' This early exit and the one above still run the Finally block, which releases
            ' whatever COM objects were obtained.
            If ok = 0 Then
                MsgBox("Excel worksheet " & sWorkSheet & " not found. The parameters were not exported.", , "Calculate Regression")
                Exit Sub
            Else
                oSheet = oWorkbook.Sheets.Item(sWorkSheet)
                oSheet.Activate()
            End If

            Dim scentercellformat As String
            Dim i As Int16
            Dim c As Int16

            'resolve the field results
            cApFields.GetValues(pFeature)

            'PGDB and table
            pApField = cApFields.GetApFieldByTagName("MDBPATH")
            If Not pApField Is Nothing Then
                pApField.Value = sPath
                i = 0
                c = 0
                Call GetFieldRowColumn(pApField, i, c)
                ' Row and column stay 0 when no numeric position was found. A zero in either one
                ' means the value is not written.
                If Not i = 0 And Not c = 0 Then
                    oSheet.Cells(i, c) = pApField.Value
                    ' The saved workbook name goes two rows above the path cell, so this field's
                    ' row must be at least 3.
                    oSheet.Cells(i - 2, c) = sWorkSheetSaved
                End If
            End If
            pApField = cApFields.GetApFieldByTagName("TABLENAME")
            If Not pApField Is Nothing Then
                pApField.Value = sTable
                i = 0
                c = 0
                Call GetFieldRowColumn(pApField, i, c)
                If Not i = 0 And Not c = 0 Then
                    oSheet.Cells(i, c) = If(pApField.Value, "")
                End If
            End If

            For Each pApField In cApFields.Values
                Select Case UCase(pApField.TagName)
                    ' The coefficient fields A1 to A5 are forced to 0 when not numeric. This way
                    ' they are written through the numeric formatting path below.
                    Case "A1", "A2", "A3", "A4", "A5"
                        If Not IsNumeric(pApField.Value) Then
                            pApField.Value = 0
                        End If
                End Select
            Next

            For Each pApField In cApFields.Values
                If pApField.index >= 0 Then
                    i = 0
                    c = 0
                    Call GetFieldRowColumn(pApField, i, c, scentercellformat)
                    ' Without an explicit format, decimal places shrink as the value grows. For
                    ' example, 250.123456 gets "0.000" and is written as 250.123. Any value under
                    ' 100, including negatives, gets four decimals.
                    If scentercellformat = "" Then
                        s = pApField.Value
                        If IsNumeric(s) Then
                            If s < 100 Then
                                scentercellformat = "0.0000"
                            ElseIf s >= 100 And s < 1000 Then
                                scentercellformat = "0.000"
                            ElseIf s >= 1000 And s < 10000 Then
                                scentercellformat = "0.00"
                            ElseIf s >= 10000 And s < 100000 Then
                                scentercellformat = "0.0"
                            Else
                                scentercellformat = "0"
                            End If
                        End If
                    End If
                    If Not i = 0 And Not c = 0 Then
                        If IsNumeric(pApField.Value) Then
                            oSheet.Cells(i, c) = Format(CType(pApField.Value, Double), scentercellformat)
                        Else
                            oSheet.Cells(i, c) = pApField.Value
                        End If
                    End If
                End If
            Next
            System.Windows.Forms.Application.DoEvents()

        Catch ex As Exception
            exmessage = ex.Message
        Finally
            ' Releases each interop reference from sheet down to application. The visible Excel
            ' window is left for the user.
            If Not oSheet Is Nothing Then
                Marshal.ReleaseComObject(oSheet)
                oSheet = Nothing
            End If
            If Not oWorkbook Is Nothing Then
                Marshal.ReleaseComObject(oWorkbook)
                oWorkbook = Nothing
            End If
            If Not oXLApp Is Nothing Then
                Marshal.ReleaseComObject(oXLApp)
                oXLApp = Nothing
            End If
            System.Windows.Forms.Application.DoEvents()
        End Try

    End Sub
#End Region

#Region "GetFieldRowColumn"
    ''' <summary>
    ''' Sets r and C only when a numeric row or column is found, so callers pre-set them to 0 to
    ''' detect "no cell". sFormat is assigned only when the field returns additional parameters.
    ''' </summary>
    Public Shared Sub GetFieldRowColumn(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, ByRef r As Int16, ByRef C As Int16, Optional ByRef sFormat As String = "")

        Dim sRow As String
        Dim sCol As String

        With pApField
            Dim dAddnParams As ESRI.PRIREFEN.ApFramework.dCollection = .GetAdditionalParams("", ";", "=", False)
            If Not dAddnParams Is Nothing Then
                ' Row and column come from the R and C keys of the parameters the field returns
                ' for the ";" and "=" arguments.
                sRow = CType(dAddnParams.GetValueString("R", ""), String)
                sCol = CType(dAddnParams.GetValueString("C", ""), String)
                ' If either key is missing, both are replaced by the fixed position for the tag
                ' name. Tags not listed in the fallback table leave them empty, and nothing is
                ' set.
                If sRow = "" Or sCol = "" Then
                    'try hard coded values
                    Select Case UCase(pApField.TagName)
                        ' These integers are converted to strings implicitly under Option Strict
                        ' Off, then parsed back by IsNumeric and CType below.
                        Case "AREA2MI" : sRow = 7 : sCol = 2
                        Case "FORESTPCT" : sRow = 13 : sCol = 2
                        Case FN_SLP1085FM : sRow = 9 : sCol = 2
                        Case "PRECIP25YR" : sRow = 8 : sCol = 2
                        Case "SNOWFALL" : sRow = 12 : sCol = 2
                        Case "STORAGEPCT" : sRow = 12 : sCol = 2
                        Case "PERMEAB" : sRow = 11 : sCol = 2
                        Case "A1" : sRow = 15 : sCol = 3
                        Case "A2" : sRow = 15 : sCol = 5
                        Case "A3" : sRow = 15 : sCol = 7
                        Case "A4" : sRow = 15 : sCol = 9
                        Case "A5" : sRow = 15 : sCol = 11
                        Case "MDBPATH" : sRow = 33 : sCol = 2
                        Case "TABLENAME" : sRow = 34 : sCol = 2
                        Case "HYDROID" : sRow = 3 : sCol = 2
                    End Select
                End If
                sFormat = dAddnParams.GetValueString(WshDispFormat, "")
            End If
        End With

        ' A non-numeric or missing row leaves r at the caller's value.
        If IsNumeric(sRow) Then
            r = CType(sRow, Int16)
        End If
        If IsNumeric(sCol) Then
            C = CType(sCol, Int16)
        End If

    End Sub
#End Region

End Class
