' Shared helpers that convert carrier amounts and equipment rates to an area in acres, build date
' literals and LIKE wildcards for several database kinds, format numbers and coordinates, and
' prepare WinForms DataGrid controls. The date helpers work from a flavor string ("Access",
' "Oracle", "SQLServer" or "Informix") that GetGeodatabaseFlavor derives from a workspace;
' GetDateField1 looks it up itself, while GetDateField takes it from the caller.
' ConvertUnitsToAcres divides a carrier volume from GetVolumeInGallons by a rate that
' GetEqRateInGallonsPerAcre also reduces through GetVolumeInGallons. The grid helpers run in
' sequence: SetUpDataGrid or SetUpDataGridOnly builds and binds a DataSet and hands back a table
' style through ByRef arguments, and CreateGridTextBox then adds column styles to that style. Most
' methods catch every exception and fall through to the return type's default value, so callers
' get Nothing, 0 or an empty result instead of an error.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF
Imports System.Collections.Generic
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI

Partial Public Class ImpactUtilities

    ''' <summary>
    ''' convert arraylist to a comma separated string
    ''' </summary>
    ''' <param name="AL"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ArrayList2String(ByVal AL As ArrayList) As String
        ' If the first element cannot be converted, the outer Catch ends the function, which then
        ' returns Nothing rather than an empty string.
        Try
            ' Both Nothing and an empty list return "", so callers can append the result without a
            ' null check.
            If AL Is Nothing Then
                Return ""
            End If
            If AL.Count = 0 Then
                Return ""
            End If
            ' The first element is taken without a separator, and each later one is prefixed with
            ' ", ", so a list of "a", "b", "c" becomes "a, b, c" with no trailing comma.
            Dim Str As String = CStr(AL(0))
            For i As Integer = 1 To AL.Count - 1
                ' An element that fails to concatenate is skipped silently and the loop goes on
                ' with the next one.
                Try
                    Str = Str & ", " & AL(i)
                Catch ex As Exception

                End Try
            Next
            Return Str
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Get field value from cursor
    ''' </summary>
    ''' <param name="TheTable"></param>
    ''' <param name="QF"></param>
    ''' <param name="FieldIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFieldValueFromCursor(ByVal TheTable As ITable, _
                                              ByVal QF As IQueryFilter, _
                                              ByVal FieldIndex As Integer) As Object
        ' The cursor is declared outside the Try so the Finally block can release it on both the
        ' success and the error paths.
        Dim ThePointCursor As ICursor = Nothing
        Try
            ' Passing False for recycling makes the cursor hand out a separate row object for each
            ' call to NextRow. Only the first row that matches the filter is ever read.
            ThePointCursor = TheTable.Search(QF, False)
            If Not (ThePointCursor Is Nothing) Then
                ' If no row matches, NextRow returns Nothing and the next line throws. The Catch
                ' swallows it, so the function returns Nothing.
                Dim ThePointRow As IRow = ThePointCursor.NextRow
                ' A null cell is replaced by a type-based placeholder: "" for Single and String
                ' fields, and 0 for Double, Integer, SmallInteger and OID fields.
                If TypeOf ThePointRow.Value(FieldIndex) Is System.DBNull Then
                    ' A null cell of any field type not listed here leaves the Select without a
                    ' Return, so the function returns Nothing.
                    Select Case ThePointRow.Fields.Field(FieldIndex).Type
                        Case esriFieldType.esriFieldTypeSingle
                            Return ""
                        Case esriFieldType.esriFieldTypeDouble
                            Return 0
                        Case esriFieldType.esriFieldTypeInteger
                            Return 0
                        Case esriFieldType.esriFieldTypeSmallInteger
                            Return 0
                        Case esriFieldType.esriFieldTypeOID
                            Return 0
                        Case esriFieldType.esriFieldTypeString
                            Return ""
                    End Select
                Else
                    Return ThePointRow.Value(FieldIndex)
                End If
            End If
        Catch ex As Exception

        Finally
            If Not (ThePointCursor Is Nothing) Then
                ' The COM cursor is released explicitly so the geodatabase lock and handle are
                ' freed at once rather than at some later garbage collection.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ThePointCursor)
                ThePointCursor = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Convert units to acres
    ''' </summary>
    ''' <param name="EQUOM"></param>
    ''' <param name="CARRUOM"></param>
    ''' <param name="EQUOMVAL"></param>
    ''' <param name="CARRUOMVAL"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertUnitsToAcres(ByVal EQUOM As String, _
                                               ByVal CARRUOM As String, _
                                               ByVal EQUOMVAL As Double, _
                                               ByVal CARRUOMVAL As Double) As Double
        ' Area is the carrier volume divided by the rate in gallons per acre. For example, 40
        ' QUARTS is 10 gallons, and with "GAL/A" at 5, the area is 10 / 5 = 2 acres.
        Try
            ' GetVolumeInGallons returns a Double, so storing it in a String and then applying
            ' CDbl round-trips the value through its text form.
            Dim DoseInGallons As String = GetVolumeInGallons(CARRUOM, CARRUOMVAL)
            Dim EqRateGallonsPerAcre As Double = GetEqRateInGallonsPerAcre(EQUOM, EQUOMVAL)
            ' Double division does not throw. A zero rate from an unrecognized unit gives
            ' Infinity, or NaN when the dose is also 0.
            Return CDbl(DoseInGallons) / EqRateGallonsPerAcre
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Standarize value to gallons
    ''' </summary>
    ''' <param name="CARRUOM"></param>
    ''' <param name="CARRUOMVal"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetVolumeInGallons(ByVal CARRUOM As String, _
                                              ByVal CARRUOMVal As Double) As Double
        ' Each unit string is matched exactly, in upper case with no spaces. Any unit not listed
        ' leaves Volume at 0, and that 0 is returned.
        Try
            Dim Volume As Double

            Select Case CARRUOM
                Case "GALLONS"
                    Volume = CARRUOMVal

                Case "OUNCES"
                    ' Sixteen ounces make 128 ounces in a gallon's worth here, so 64 OUNCES gives
                    ' 0.5 gallons.
                    Volume = CARRUOMVal / 128 'fluid ounce

                Case "FLUID"
                    Volume = CARRUOMVal / 128 'ounce - assume fluid ounce

                Case "PINTS"
                    Volume = CARRUOMVal / 8

                Case "QUARTS"
                    Volume = CARRUOMVal / 4

                Case "POUNDS"
                    ' POUNDS uses the same divisor as PINTS, a fixed 8 per gallon.
                    Volume = CARRUOMVal / 8

                Case "LITERS"
                    ' Liters are divided by 3.785, so 7.57 LITERS gives about 2 gallons.
                    Volume = CARRUOMVal / 3.785

                Case Else

            End Select

            Return Volume
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Get Equipment rate in gallon per acre
    ''' </summary>
    ''' <param name="EQUOM"></param>
    ''' <param name="EQUOMVAL"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEqRateInGallonsPerAcre(ByVal EQUOM As String, _
                                                    ByVal EQUOMVAL As Double) As Double
        ' Only the numerator unit of the rate string is used, for example "FL OZ" from "FL OZ PER
        ' AC". The area part after the divider is not read, so it is always taken to be acres.
        Dim EqRateUnits() As String 'ex. gal/a, fl oz per ac
        Try
            ' A slash is checked before "PER". If neither is present, EqRateUnits stays Nothing,
            ' indexing it throws, and the function returns 0.
            If EQUOM.IndexOf("/") >= 0 Then
                EqRateUnits = EQUOM.Split("/")
            ElseIf EQUOM.IndexOf("PER") >= 0 Then
                EqRateUnits = EQUOM.Split(New String() {"PER"}, StringSplitOptions.None)
            End If
            ' Spaces are removed so that "GAL / A" yields "GAL". The unit must still match one of
            ' GetVolumeInGallons' exact names, so an abbreviation like "GAL" returns a volume of
            ' 0.
            Return GetVolumeInGallons(EqRateUnits(0).Replace(" ", ""), EQUOMVAL)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Get Geodatabase type
    ''' </summary>
    ''' <param name="pWorkspace">database</param>
    ''' <returns>geodatabase flavor</returns>
    ''' <remarks></remarks>
    Public Shared Function GetGeodatabaseFlavor(ByRef pWorkspace As IWorkspace) As String
        Try
            ' pWorkspace is passed ByRef, but it is only read here.
            Select Case pWorkspace.Type
                Case esriWorkspaceType.esriLocalDatabaseWorkspace
                    Return "Access"
                Case esriWorkspaceType.esriRemoteDatabaseWorkspace
                    ' A remote workspace is told apart by the reserved keywords its SQL syntax
                    ' reports. The loop stops at the first empty or Nothing keyword.
                    Dim KeyWords As IEnumBSTR = CType(pWorkspace, ISQLSyntax).GetKeywords
                    Dim KeyWord As String = KeyWords.Next
                    GetGeodatabaseFlavor = "Unknown"
                    ' Every keyword is examined, and a later match overwrites an earlier one, so
                    ' the last recognized keyword decides the result. If none match, the result
                    ' stays "Unknown".
                    While KeyWord <> ""
                        If KeyWord = "ACCESS" Then
                            GetGeodatabaseFlavor = "Oracle"
                        ElseIf KeyWord = "AUTHORIZATION" Then
                            GetGeodatabaseFlavor = "SQLServer"
                        ElseIf KeyWord = "?" Then
                            GetGeodatabaseFlavor = "Informix"
                        End If
                        KeyWord = KeyWords.Next
                    End While
                ' Workspace types not listed here leave the return value unset, so the function
                ' returns Nothing.
                Case esriWorkspaceType.esriFileSystemWorkspace
                    Return "Invalid"
            End Select
        Catch ex As Exception
            GetGeodatabaseFlavor = "Unknown"
        End Try
    End Function

    ''' <summary>
    ''' Get string of date for Access, Oracle, SQLServer, Informix, DB2 database
    ''' </summary>
    ''' <param name="pWS">workspace</param>
    ''' <param name="MyDate">date</param>
    ''' <param name="IncludeTime">time</param>
    ''' <returns>string of date field based on database type</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDateField1(ByVal pWS As IWorkspace, _
                                  ByVal MyDate As Date, _
                                  Optional ByVal IncludeTime As Boolean = False) As String
        ' This variant looks up the flavor from the workspace and does not zero-pad month or day.
        ' A month of 3 and a day of 5 give "3-5", while GetDateField gives "03-05".
        Try
            Dim GDBFlavor As String = ImpactUtilities.GetGeodatabaseFlavor(pWS)
            Dim DateString As String
            Dim Year As String = MyDate.Year
            Dim Month As String = MyDate.Month
            Dim Day As String = MyDate.Day
            Dim TimeString As String
            Dim Hh As String = MyDate.Hour
            Dim Mm As String = MyDate.Minute
            Dim Ss As String = MyDate.Second
            ' Time parts are never padded, so 14 hours, 7 minutes and 9 seconds become "14:7:9".
            TimeString = Hh & ":" & Mm & ":" & Ss
            ' An "Unknown", "Invalid" or Nothing flavor matches no case, so DateString stays
            ' unassigned and Nothing is returned.
            Select Case GDBFlavor
                ' Access literals are wrapped in # and ordered month-day-year. The other branches
                ' use year-month-day, either quoted or passed through TO_DATE.
                Case "Access"
                    If Not IncludeTime Then
                        DateString = "#" & Month & "-" & Day & "-" & Year & " 00:00:00#"
                    Else
                        DateString = "#" & Month & "-" & Day & "-" & Year & " " & TimeString & "#"
                    End If
                Case "Oracle"
                    If Not IncludeTime Then
                        DateString = "TO_DATE('" & Year & "-" & Month & "-" & Day & " " & _
                                    "00:00:00','YYYY-MM-DD HH24:MI:SS'"
                    Else
                        DateString = "TO_DATE('" & Year & "-" & Month & "-" & Day & " " & _
                                    TimeString & "','YYYY-MM-DD HH24:MI:SS'"
                    End If
                Case "SQLServer"
                    If Not IncludeTime Then
                        DateString = "'" & Year & "-" & Month & "-" & Day & " 00:00:00'"
                    Else
                        DateString = "'" & Year & "-" & Month & "-" & Day & " " & TimeString & "'"
                    End If
                Case "Informix"
                    If Not IncludeTime Then
                        DateString = "'" & Year & "-" & Month & "-" & Day & " 00:00:00'"
                    Else
                        DateString = "'" & Year & "-" & Month & "-" & Day & " " & TimeString & "'"
                    End If
                Case "DB2"
                    If Not IncludeTime Then
                        DateString = "TO_DATE('" & Year & "-" & Month & "-" & Day & " " & _
                                    "00:00:00','YYYY-MM-DD HH24:MI:SS'"
                    Else
                        DateString = "TO_DATE('" & Year & "-" & Month & "-" & Day & " " & _
                                    TimeString & "','YYYY-MM-DD HH24:MI:SS'"
                    End If
            End Select
            Return DateString
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Get string of date for Access, Oracle, SQLServer, Informix, DB2 database
    ''' </summary>
    ''' <param name="MyDate">date</param>
    ''' <param name="IncludeTime">time</param>
    ''' <returns>string of date field based on database type</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDateField(ByVal GDBFlavor As String, _
                                  ByVal MyDate As Date, _
                                  Optional ByVal IncludeTime As Boolean = False) As String
        ' The caller supplies the flavor, usually a value already obtained from
        ' GetGeodatabaseFlavor, which saves a round trip to the workspace for each date.
        Try
            Dim DateString As String
            Dim Year As String = MyDate.Year
            Dim Month As String = MyDate.Month
            Dim Day As String = MyDate.Day
            Dim TimeString As String
            Dim Hh As String = MyDate.Hour
            Dim Mm As String = MyDate.Minute
            Dim Ss As String = MyDate.Second
            TimeString = Hh & ":" & Mm & ":" & Ss
            ' Only month and day are padded to two digits. Year and the time parts keep their
            ' natural width.
            If Month.Length = 1 Then Month = "0" & Month
            If Day.Length = 1 Then Day = "0" & Day
            ' The returned text is a literal meant to be joined into a where clause. The quotes or
            ' # delimiters are already included, so the caller must not add its own.
            Select Case GDBFlavor
                Case "Access"
                    If Not IncludeTime Then
                        DateString = "#" & Month & "-" & Day & "-" & Year & " 00:00:00#"
                    Else
                        DateString = "#" & Month & "-" & Day & "-" & Year & " " & TimeString & "#"
                    End If
                Case "Oracle"
                    If Not IncludeTime Then
                        DateString = "TO_DATE('" & Year & "-" & Month & "-" & Day & " " & _
                                    "00:00:00','YYYY-MM-DD HH24:MI:SS')"
                    Else
                        DateString = "TO_DATE('" & Year & "-" & Month & "-" & Day & " " & _
                                    TimeString & "','YYYY-MM-DD HH24:MI:SS'"
                    End If
                Case "SQLServer"
                    If Not IncludeTime Then
                        DateString = "'" & Year & "-" & Month & "-" & Day & " 00:00:00'"
                    Else
                        DateString = "'" & Year & "-" & Month & "-" & Day & " " & TimeString & "'"
                    End If
                Case "Informix"
                    If Not IncludeTime Then
                        DateString = "'" & Year & "-" & Month & "-" & Day & " 00:00:00'"
                    Else
                        DateString = "'" & Year & "-" & Month & "-" & Day & " " & TimeString & "'"
                    End If
                Case "DB2"
                    If Not IncludeTime Then
                        DateString = "TO_DATE('" & Year & "-" & Month & "-" & Day & " " & _
                                    "00:00:00','YYYY-MM-DD HH24:MI:SS'"
                    Else
                        DateString = "TO_DATE('" & Year & "-" & Month & "-" & Day & " " & _
                                    TimeString & "','YYYY-MM-DD HH24:MI:SS'"
                    End If
            End Select
            Return DateString
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Get Like character for datbase query
    ''' </summary>
    ''' <param name="GDBFlavor">database flavor</param>
    ''' <returns>character</returns>
    ''' <remarks></remarks>
    Public Shared Function GetLIKECharacter(ByVal GDBFlavor As String) As String
        Try
            ' Only "Access" and "Oracle" are named. Every other flavor, including "SQLServer" and
            ' "Informix", falls into Case Else and gets "*".
            Select Case GDBFlavor
                'MDB  *
                'SDE  %
                'PERS %
                Case "Access"
                    Return "*"
                Case "Oracle"
                    Return "%"
                Case Else
                    Return "*"
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Get Date from string
    ''' </summary>
    ''' <param name="DateText">string (mm/dd/yyyy)</param>
    ''' <returns>date</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDate(ByVal DateText As String) As Date
        ' Text is read strictly as month/day/year split on "/", so "3/5/2020" gives month 3 and
        ' day 5. Fewer than three parts, non-numeric parts or an impossible day throw inside the
        ' Try, and the function returns the default Date value.
        Try
            Dim Mm As Integer
            Dim Dd As Integer
            Dim Yyyy As Integer
            Dim parts() As String = DateText.Split("/")
            Mm = CInt(parts(0))
            Dd = CInt(parts(1))
            Yyyy = CInt(parts(2))
            GetDate = New Date(Yyyy, Mm, Dd)
            Return GetDate
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Project a point to WGS84
    ''' </summary>
    ''' <param name="pPoint">point</param>
    ''' <returns>WGS84 point</returns>
    ''' <remarks></remarks>
    Public Shared Function ProjectPoint2WSG84(ByVal pPoint As IPoint) As IPoint
        ' 4326 is the EPSG code of the WGS 84 geographic coordinate system.
        Try
            Dim pSpatRef As ISpatialReference
            Dim iWGS84GCS As Integer = 4326
            Dim pSptRefFac As ISpatialReferenceFactory = New SpatialReferenceEnvironment
            pSpatRef = pSptRefFac.CreateGeographicCoordinateSystem(iWGS84GCS)
            ' Project changes the point passed in, so the caller's point is reprojected too. The
            ' returned reference is that same object.
            pPoint.Project(pSpatRef)
            Return pPoint
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' format number
    ''' </summary>
    ''' <param name="dValue">number</param>
    ''' <param name="NumDecimals">number of decimals</param>
    ''' <returns>string of number having number of decimals</returns>
    ''' <remarks></remarks>
    Public Shared Function FormatNumber(ByVal dValue As Double, _
                                        ByVal NumDecimals As Integer) As String
        ' The ArcObjects NumericFormat rounds to NumDecimals decimal places and adds no thousands
        ' separator or plus sign, so 3.14159 with 2 decimals gives "3.14".
        Try
            Dim pNumFormat As INumericFormat
            Dim pNumFormatString As INumberFormat
            pNumFormat = New NumericFormat
            With pNumFormat

                .AlignmentOption = esriNumericAlignmentEnum.esriAlignLeft

                .RoundingOption = esriRoundingOptionEnum.esriRoundNumberOfDecimals

                .RoundingValue = NumDecimals

                .ShowPlusSign = False

                .UseSeparator = False

                .ZeroPad = False

            End With

            ' The same object is used through its INumberFormat interface, which supplies
            ' ValueToString.
            pNumFormatString = pNumFormat

            FormatNumber = pNumFormatString.ValueToString(dValue)
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Get Lat/Long in DegMinSec
    ''' </summary>
    ''' <param name="DegreeVal">dd</param>
    ''' <param name="IsLatitude">is_latitude</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Shared Function GetLatLongInDegMin(ByVal DegreeVal As Double, ByVal IsLatitude As Boolean) As String
        ' Degrees are cut toward zero and the minutes and seconds come from the absolute fraction.
        ' Seconds are floored, not rounded, so the output can sit up to one second below the true
        ' value.
        Try
            Dim ip_deg As Integer 'intpart of degree
            Dim ip_min As Integer 'intpart of minute
            Dim ip_sec As Integer 'intpart of second
            Dim frac1 As Double  'fractional part in degree
            Dim frac_min As Double  'fractional part in minute
            Dim Result As String
            ' Ceiling is used for negative values so that -77.5 gives -77 and not -78, which keeps
            ' the fraction positive for the minute step.
            If DegreeVal < 0 Then
                ip_deg = CInt(System.Math.Ceiling(DegreeVal))
            Else
                ip_deg = CInt(System.Math.Floor(DegreeVal))
            End If

            ' Worked example for -77.5083: |−77.5083| − 77 = 0.5083, times 60 gives 30.498, so the
            ' minutes are 30. Then 0.498 × 60 = 29.88, so the seconds are 29.
            frac1 = (Math.Abs(DegreeVal) - Math.Abs(ip_deg)) * 60
            ip_min = CInt(Math.Floor(frac1))
            frac_min = (Math.Abs(frac1) - Math.Abs(ip_min)) * 60
            ip_sec = CInt(Math.Floor(frac_min))

            ' The degree part keeps its minus sign even though a hemisphere letter is added after
            ' it. The example above becomes "-77 Deg 30 Min 29 Sec W".
            Result = CStr(ip_deg) & " Deg " & CStr(ip_min) & " Min " & CStr(ip_sec) & " Sec"
            If IsLatitude Then
                ' Zero counts as non-negative and gets N or E. A value between -1 and 0 shows 0
                ' degrees but still gets S or W.
                If DegreeVal < 0 Then
                    Result &= " S"
                Else
                    Result &= " N"
                End If
            Else
                If DegreeVal < 0 Then
                    Result &= " W"
                Else
                    Result &= " E"
                End If
            End If
            Return Result
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Setup DataGrid
    ''' </summary>
    ''' <param name="DataGrid"></param>
    ''' <param name="DataGridName"></param>
    ''' <param name="ColNameList"></param>
    ''' <param name="TableStyle"></param>
    ''' <param name="DataSet"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetUpDataGrid(ByVal DataGrid As System.Windows.Forms.DataGrid, _
                                    ByVal DataGridName As String, _
                                    ByVal ColNameList As ArrayList, _
                                    ByRef TableStyle As System.Windows.Forms.DataGridTableStyle, _
                                    ByRef DataSet As System.Data.DataSet)
        ' On a failed check, a message box is shown and the ByRef TableStyle and DataSet are left
        ' untouched. Callers must not assume they were assigned.
        Try
            If DataGrid Is Nothing Then
                MsgBox("DataGrid not found!", MsgBoxStyle.Information, "Impact Analysis")
                Exit Sub
            End If

            If ColNameList Is Nothing Then
                MsgBox("List of column names not found!", MsgBoxStyle.Information, "Impact Analysis")
                Exit Sub
            End If

            If ColNameList.Count = 0 Then
                MsgBox("No Column name found!", MsgBoxStyle.Information, "Impact Analysis")
                Exit Sub
            End If

            ' The data set is built and bound before the style is created. The style's mapping
            ' name equals the table name, and that link is what applies the style to the bound
            ' table.
            DataSet = MakeDataSet(DataGrid, DataGridName, ColNameList)

            TableStyle = SetupTableStyle(DataGridName, DataGrid, Color.LightGray)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Make up DataSet - this dataSet will be connected to the datagrid
    ''' </summary>
    ''' <param name="DataGrid">DataGrid control</param>
    ''' <param name="DataGridName">Name of DataSet = Name of DataGrid</param>
    ''' <Param name="ColNameList">Columns Names of the datagrid</Param>
    ''' <remarks></remarks>
    Public Shared Function MakeDataSet(ByVal DataGrid As System.Windows.Forms.DataGrid, _
                                       ByVal DataGridName As String, _
                                       ByVal ColNameList As ArrayList) As System.Data.DataSet
        ' Each entry in ColNameList becomes one column of the default String type, in list order.
        Dim ds As DataSet
        Dim dt As DataTable
        Dim dc As DataColumn
        Dim i As Integer

        Try
            ds = New DataSet
            dt = New DataTable(DataGridName)
            'Add columns based on name list
            For i = 0 To ColNameList.Count - 1
                dc = New DataColumn(CStr(ColNameList.Item(i)))
                ' A repeated name in ColNameList makes Columns.Add throw. The Catch then returns
                ' Nothing, and the grid stays unbound.
                dt.Columns.Add(dc)
            Next

            ds.Tables.Add(dt)

            ' Bind the data.
            DataGrid.SetDataBinding(ds, DataGridName)

            Return ds
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' DataGrid is not databasound
    ''' </summary>
    ''' <param name="DataGrid"></param>
    ''' <param name="DataSetName"></param>
    ''' <param name="DataGridName"></param>
    ''' <param name="TableStyle"></param>
    ''' <param name="DataTable"></param>
    ''' <param name="DataSet"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetUpDataGridOnly(ByVal DataGrid As System.Windows.Forms.DataGrid, _
                                        ByVal DataSetName As String, _
                                        ByVal DataGridName As String, _
                                        ByRef TableStyle As System.Windows.Forms.DataGridTableStyle, _
                                        ByRef DataTable As System.Data.DataTable, _
                                        ByRef DataSet As System.Data.DataSet)
        ' Unlike SetUpDataGrid, no columns are required here. The table starts empty, and the
        ' caller adds columns and rows through the ByRef DataTable.
        Try

            If DataGrid Is Nothing Then
                MsgBox("DataGrid not found!", MsgBoxStyle.Information, "Impact Analysis")
                Exit Sub
            End If

            MakeDataSetOnly(DataGrid, DataSetName, DataGridName, DataTable, DataSet)

            TableStyle = SetupTableStyle(DataGridName, DataGrid, Color.LightGray)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Make up DataSet for non-dataBinding datagrid
    ''' </summary>
    ''' <param name="DataGrid">DataGrid control</param>
    ''' <param name="DataSetName">dataSet name</param>
    ''' <param name="DataGridName">Name of DataSet = Name of DataGrid</param>
    ''' <param name="DataTable">dataTable</param>
    ''' <param name="mydataset">dataSet</param>
    '''<remarks>columns will be added in the grid only as data records added in datatable</remarks>
    Public Shared Sub MakeDataSetOnly(ByVal DataGrid As System.Windows.Forms.DataGrid, _
                                 ByVal DataSetName As String, _
                                ByVal DataGridName As String, _
                                ByRef DataTable As DataTable, _
                                ByRef mydataset As System.Data.DataSet)
        Try
            ' The new DataSet and DataTable are handed back through the ByRef parameters. Any
            ' objects the caller held before are replaced, not reused.
            mydataset = New DataSet(DataSetName)

            DataTable = New DataTable(DataGridName)

            mydataset.Tables.Add(DataTable)
            ' The binding is made by table name, so later changes to the returned DataTable show
            ' up in the grid.
            DataGrid.SetDataBinding(mydataset, DataGridName)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Set up datagrid table style
    ''' </summary>
    ''' <param name="DataGridName">name of datagrid control</param>
    ''' <param name="DataGrid">datagrid control</param>
    ''' <param name="GridAlternatingColor">alternative color for table style</param>
    ''' <returns>table style</returns>
    ''' <remarks></remarks>
    Public Shared Function SetupTableStyle(ByVal DataGridName As String, _
                                           ByVal DataGrid As System.Windows.Forms.DataGrid, _
                                           ByVal GridAlternatingColor As System.Drawing.Color) As System.Windows.Forms.DataGridTableStyle
        Try
            Dim styleGrid As DataGridTableStyle

            ' The style collection is keyed by mapping name. An existing style is reused, which
            ' avoids adding a second style with the same mapping name.
            If Not DataGrid.TableStyles.Contains(DataGridName) Then
                styleGrid = New DataGridTableStyle
                styleGrid.MappingName = DataGridName
                styleGrid.AlternatingBackColor = GridAlternatingColor
                DataGrid.TableStyles.Add(styleGrid)
            Else
                ' When an existing style is reused, GridAlternatingColor is not applied to it. It
                ' keeps whatever color it already had.
                styleGrid = DataGrid.TableStyles.Item(DataGridName)
            End If

            Return styleGrid
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Create text box for datagrid
    ''' </summary>
    ''' <param name="ColumnName">column name</param>
    ''' <param name="ColumnHeading">column heading</param>
    ''' <param name="ColumnWidth">column width</param>
    ''' <param name="TableStyle">table style</param>
    ''' <remarks></remarks>
    Public Shared Sub CreateGridTextBox(ByVal ColumnName As String, _
                                        ByVal ColumnHeading As String, _
                                        ByVal ColumnWidth As Integer, _
                                        ByVal TableStyle As System.Windows.Forms.DataGridTableStyle, _
                                        Optional ByVal sDefaultText As String = "")

        Try
            Dim tbCol As DataGridTextBoxColumn
            ' setup column info
            tbCol = New DataGridTextBoxColumn
            ' MappingName must match a column name of the table bound under this style for the
            ' column to show data.
            tbCol.MappingName = ColumnName
            tbCol.HeaderText = ColumnHeading
            tbCol.Width = ColumnWidth
            ' NullText is what the cell shows for a null value, so sDefaultText acts as the
            ' placeholder for empty cells.
            tbCol.NullText = sDefaultText

            ' Column styles appear in the order they are added, so the call order sets the
            ' left-to-right order of the grid columns.
            TableStyle.GridColumnStyles.Add(tbCol)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' The body is empty, so a call adds nothing to TableStyle.
    ''' </summary>
    Public Shared Sub CreateGridCheckBox(ByVal ColumnName As String, _
                                     ByVal ColumnHeading As String, _
                                     ByVal ColumnWidth As Integer, _
                                     ByVal TableStyle As System.Windows.Forms.DataGridTableStyle)
    End Sub

    ''' <summary>
    ''' Append multiple column values into one string
    ''' </summary>
    ''' <param name="pDataTable">Data table</param>
    ''' <param name="ColName1">column 1 name</param>
    ''' <param name="ColName2">column 2 name</param>
    ''' <param name="ColName3">column 3 name</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Shared Function AppendColumnValuesInDataTable(ByVal pDataTable As DataTable, _
                                                        ByVal ColName1 As String, _
                                                        Optional ByVal ColName2 As String = "", _
                                                        Optional ByVal ColName3 As String = "") As String

        ' Each row becomes one line, and the lines are joined with a carriage return. Two columns
        ' use ",  " (comma and two spaces) between values, and three columns use ", ".
        Try
            Dim ColVal As ArrayList = New ArrayList
            Dim AppendedStr As String
            Dim col1Index As Integer
            Dim col2Index As Integer
            Dim col3Index As Integer
            ' Columns are matched by exact name. A name that matches nothing leaves its index at
            ' 0, so the first column's values are used in its place.
            For i As Integer = 0 To pDataTable.Columns.Count - 1
                If pDataTable.Columns.Item(i).ColumnName = ColName1 Then
                    col1Index = i
                End If
                If ColName2.Length > 0 Then
                    If pDataTable.Columns.Item(i).ColumnName = ColName2 Then
                        col2Index = i
                    End If
                End If
                If ColName3.Length > 0 Then
                    If pDataTable.Columns.Item(i).ColumnName = ColName3 Then
                        col3Index = i
                    End If
                End If
            Next

            ' The mode is picked by which names are non-empty. A third name given without a second
            ' matches no branch, so nothing is collected and the function returns Nothing.
            If ColName1.Length > 0 And ColName2.Length = 0 And ColName3.Length = 0 Then
                For i As Integer = 0 To pDataTable.Rows.Count - 1
                    Dim currentRow As DataRow = pDataTable.Rows.Item(i)
                    ' CStr of a null cell throws, and the Catch then makes the whole function
                    ' return Nothing.
                    Dim TempStr As String = CStr(currentRow.Item(col1Index))
                    ColVal.Add(TempStr)
                Next
            End If

            If ColName1.Length > 0 And ColName2.Length > 0 And ColName3.Length = 0 Then
                For i As Integer = 0 To pDataTable.Rows.Count - 1
                    Dim currentRow As DataRow = pDataTable.Rows.Item(i)
                    Dim TempStr As String = CStr(currentRow.Item(col1Index) & ",  " & currentRow.Item(col2Index))
                    ColVal.Add(TempStr)
                Next
            End If

            If ColName1.Length > 0 And ColName2.Length > 0 And ColName3.Length > 0 Then
                For i As Integer = 0 To pDataTable.Rows.Count - 1
                    Dim currentRow As DataRow = pDataTable.Rows.Item(i)
                    Dim TempStr As String = CStr(currentRow.Item(col1Index) & ", " & currentRow.Item(col2Index) & ", " & currentRow.Item(col3Index))
                    ColVal.Add(TempStr)
                Next
            End If


            ' A single row is returned as is, with no separator. No rows at all return Nothing
            ' rather than "".
            If ColVal.Count = 1 Then
                AppendedStr = CStr(ColVal.Item(0))
                Return AppendedStr
            ElseIf ColVal.Count = 0 Then
                Exit Function
            End If

            AppendedStr = ""
            For i As Integer = 0 To ColVal.Count - 1
                ' A carriage return follows every line except the last, so three rows give "r1" &
                ' vbCr & "r2" & vbCr & "r3".
                If i < ColVal.Count - 1 Then
                    AppendedStr = AppendedStr & ColVal.Item(i) & vbCr
                ElseIf i = ColVal.Count - 1 Then
                    AppendedStr = AppendedStr & ColVal.Item(i)
                End If
            Next

            Return AppendedStr

        Catch ex As Exception

        End Try
    End Function

End Class
