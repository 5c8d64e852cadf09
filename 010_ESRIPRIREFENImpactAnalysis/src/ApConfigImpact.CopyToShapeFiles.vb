' Copies geodatabase schemas and rows into shapefile-style workspaces. CopyFeatureClass2ShapeFile
' and CopyTable2ShapeFileWks open the target by name, or else create it from a cloned copy of the
' source fields. That copy has TrnFields renames and exclusions applied, and long names cut to 10
' characters, with each original-to-new name recorded in a caller-held hashtable. CopyTableRoot
' builds the same kind of target but keeps the field names and passes the source class
' identifiers. CopyRow2Table then fills one new row or feature of such a target, can use a name
' hashtable to find source fields, and reprojects geometry when spatial references differ.
' CreateShapeWorkspace opens the folder workspace, and getReportDateTimeAsString builds timestamp
' text.
Imports System.Text
Imports System.Collections
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework.ApConfig
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.ApHydro.ApConfigAttTbl
Imports ESRI.PRIREFEN.ApHydro.ApConfigLayer

Partial Public Class ApConfigImpact
    Inherits ESRI.PRIREFEN.ApHydro.ApConfig


    ''' <summary>
    ''' Returns the existing feature class named TOName when one opens, setting bExist True and
    ''' leaving its schema alone; otherwise it builds one from the source fields and sets bExist
    ''' False. htFieldNames is ByRef, so a caller that passes the same table across calls gets new
    ''' short names that are unique across all of them. On any exception the error is shown in a
    ''' message box and Nothing is returned.
    ''' </summary>
    Public Shared Function CopyFeatureClass2ShapeFile(ByVal pFeatureClass As IFeatureClass, ByVal pWorkspace As IWorkspace, _
                                                      ByRef bExist As Boolean, _
                                                      ByRef htFieldNames As Hashtable, _
                                                        ByVal dParams As ApFramework.dCollection, ByVal cExcludedFields As ApFramework.ApFields, _
                                                      Optional ByVal ShapeFieldName As String = "Shape", _
                                                      Optional ByVal nameprefix As String = "", Optional ByVal namesuffix As String = "", _
                                                         Optional ByVal OutputSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing) As IFeatureClass
        Try
            Dim pFeatureClass_shped As IFeatureClass
            Dim pFWS As IFeatureWorkspace
            Dim pFields As IFields = Nothing
            Dim pFields_i As IFields = Nothing
            Dim pClone As IClone
            Dim pTrnFields As TrnFields = Nothing
            Dim pTrnField As TrnField
            Dim pField As IField
            Dim pFieldEdit As IFieldEdit2 = Nothing
            Dim pField_cloned As IField
            Dim icnt As Long
            Dim pGeoDs As IGeoDataset
            Dim TOName As String = Nothing
            Dim CONFIGKEYWORD As String

            Dim pField_i As IField
            Dim pFields2 As IFields
            Dim pField2 As IField
            Dim pFieldsEdit As IFieldsEdit
            Dim pApField As ApFramework.ApField
            Dim sUCaseName As String

            '过滤掉指类的Field
            If ShapeFieldName = "" Then
                ShapeFieldName = "Shape"
            End If
            ' A missing hashtable is created here, and because the parameter is ByRef the caller
            ' gets it back filled with the name mapping.
            If htFieldNames Is Nothing Then htFieldNames = New Hashtable

            ' The create branch below runs only when .OpenFeatureClass returns Nothing; an
            ' exception there goes to the error handler instead.
            With apProgMgr.pUtils
                If Not dParams Is Nothing Then
                    pTrnFields = dParams.GetValue("TRNFIELDS")
                    TOName = dParams.GetValueString("TONAME", "")
                    sUCaseName = dParams.GetValueString("FDNAME", "")
                    CONFIGKEYWORD = dParams.GetValueString("CONFIGKEYWORD", "")
                End If
                ' The name is taken from TONAME, or else from the source alias. The suffix is
                ' appended before the prefix is added, so alias 'Roads' with prefix 'a_' and
                ' suffix '_x' becomes 'a_Roads_x'.
                If TOName = "" Then
                    TOName = pFeatureClass.AliasName
                End If
                If namesuffix <> "" Then TOName = TOName & namesuffix
                If nameprefix <> "" Then TOName = nameprefix & TOName

                pFWS = pWorkspace
                ' An existing class found under that name is returned as is, with no field
                ' renaming and no entries added to htFieldNames.
                pFeatureClass_shped = .OpenFeatureClass(pWorkspace, TOName)

                If pFeatureClass_shped Is Nothing Then
                    bExist = False
                    ' Work on a clone so the renames below never touch the source class's own
                    ' field objects.
                    pClone = pFeatureClass.Fields
                    pFields = pClone.Clone
                    If Not pTrnFields Is Nothing Then
                        ' Each TrnField whose FromField is present and differs from ToField gets
                        ' both name and alias set to ToField; entries whose FromField is not found
                        ' are skipped.
                        For Each pTrnField In pTrnFields
                            icnt = pFields.FindField(pTrnField.FromField)
                            If icnt >= 0 Then
                                pField = pFields.Field(icnt)
                                If pTrnField.FromField <> pTrnField.ToField Then
                                    pFieldEdit = pField
                                    pFieldEdit.AliasName = pTrnField.ToField
                                    pFieldEdit.Name = pTrnField.ToField
                                End If
                            End If
                        Next
                    End If
                    pClone = pFields
                    'Adding Code To Delete Excluded Fields In ApFields
                    If Not cExcludedFields Is Nothing AndAlso cExcludedFields.Count > 0 Then
                        ' Exclusions are looked up after the TrnFields renames, so they match by
                        ' the renamed names. Each ApField's index is overwritten with its position
                        ' in this clone, or -1 when absent.
                        pFields2 = pClone.Clone
                        pFieldsEdit = pFields2
                        For Each pApField In cExcludedFields.Values
                            pApField.index = pFields2.FindField(pApField.Name)
                            If pApField.index >= 0 Then
                                pField2 = pFields2.Field(pApField.index)
                                pFieldsEdit.DeleteField(pField2)
                            End If
                        Next pApField
                    End If
                    ' Without exclusions pFields2 is still unset here, so a plain clone is taken
                    ' and the renaming loop below has one set of fields to work on.
                    If pFields2 Is Nothing Then
                        pFields2 = pClone.Clone
                        pFieldsEdit = pFields2
                    End If
                    'Check Field Name 
                    For i As Integer = 0 To pFields2.FieldCount - 1
                        pField_cloned = pFields2.Field(i)
                        ' The geometry field takes ShapeFieldName, which is also passed to
                        ' CreateFeatureClass below. The OID field keeps its name, and every other
                        ' field gets a name short enough for a shapefile.
                        Select Case pField_cloned.Type
                            Case esriFieldType.esriFieldTypeGeometry
                                CType(pField_cloned, IFieldEdit).Name = ShapeFieldName
                                If Not OutputSpatialRef Is Nothing Then
                                    ' Only the clone's geometry definition gets the new reference,
                                    ' so the class is created in that system; rows copied later
                                    ' through CopyRow2Table are projected into it when the
                                    ' reference names differ.
                                    CType(pField_cloned.GeometryDef, IGeometryDefEdit).SpatialReference = OutputSpatialRef
                                End If
                            Case esriFieldType.esriFieldTypeOID

                            Case Else
                                Dim fdName As String = pField_cloned.Name
                                Dim s As String = fdName
                                ' Names of 10 or more characters are cut to their first 10, the
                                ' dBASE field name limit of shapefiles, and then made unique
                                ' against names already recorded. For example 'POPULATION_2010'
                                ' becomes 'POPULATION', or 'POPULATIO0' if that is taken. Shorter
                                ' names only get the dot replacement, with no uniqueness check.
                                If fdName.Length >= 10 Then
                                    s = getUniqueName1(htFieldNames, Replace(fdName.Substring(0, 10), ".", "_"))
                                End If
                                ' Dots become underscores before the uniqueness check, so the name
                                ' checked is the one stored in htFieldNames.
                                s = Replace(s, ".", "_")
                                CType(pField_cloned, IFieldEdit).Name = s
                                ' Records original name to new name, so later calls sharing the
                                ' table avoid reusing the new name.
                                HashtableAddValue(htFieldNames, fdName, s, False)
                        End Select
                    Next i
                    ' The class is created from pFields2, so its columns carry exactly the names
                    ' just recorded in htFieldNames.
                    pFeatureClass_shped = pFWS.CreateFeatureClass(TOName, pFields2, Nothing, Nothing, esriFeatureType.esriFTSimple, ShapeFieldName, "")
                Else
                    bExist = True
                End If
                Return pFeatureClass_shped
            End With

        Catch ex As Exception
            MsgBox("CopyFeatureClass2Shapefile: " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Opens the folder at sPath as a shapefile workspace. Any exception yields Nothing rather than
    ''' an error, so callers must test the result.
    ''' </summary>
    Public Shared Function CreateShapeWorkspace(ByVal sPath As String) As IWorkspace

        Dim pWspFactory As IWorkspaceFactory
        Dim pFilespaceWS As IFeatureWorkspace
        Try
            pWspFactory = New ShapefileWorkspaceFactory
            pFilespaceWS = pWspFactory.OpenFromFile(sPath, 0)

            Return pFilespaceWS
        Catch ex As Exception
            pFilespaceWS = Nothing
            Return pFilespaceWS
        End Try
    End Function
    ''' <summary>
    ''' Returns sName when no value in htNames equals it. Otherwise it replaces the last character
    ''' with a digit 0-9, then the last two characters with 10-99, and returns the first candidate
    ''' not yet present. For a taken 'POPULATION' it tries 'POPULATIO0' to 'POPULATIO9', then
    ''' 'POPULATI10' to 'POPULATI99', so the result never gets longer than sName. If all 100 are
    ''' taken, the last candidate is returned anyway; any exception yields Nothing.
    ''' </summary>
    Public Shared Function getUniqueName1(ByVal htNames As Hashtable, ByVal sName As String) As String

        Try

            Dim OriginName As String
            If Not htNames.ContainsValue(sName) Then
                getUniqueName1 = sName
            Else
                'adding new name
                OriginName = sName.Substring(0, sName.Length - 1)
                For i = 0 To 99
                    If i > 9 Then
                        ' From 10 on two digits are appended, so two characters are dropped to
                        ' keep the length unchanged.
                        OriginName = sName.Substring(0, sName.Length - 2)
                    End If
                    getUniqueName1 = OriginName & CStr(i)
                    If Not htNames.ContainsValue(getUniqueName1) Then
                        Exit For
                    End If
                Next i
            End If
        Catch ex As Exception

        End Try
    End Function
    '''<summary>
    ''' Copy a Row to a table(shape feature class) according the Excluding fields
    ''' if has shape fields, only copy geometry 
    ''' </summary>
    ''' <param name="pTable">output table or feature class</param>
    ''' <param name="pRow">input row or feature</param>
    ''' <param name="cApExcludedFields">excluding fields if giving</param>
    Public Shared Function CopyRow2Table(ByVal pTable As ITable, ByVal pRow As IRow, _
                                         Optional ByVal cApExcludedFields As ApFramework.ApFields = Nothing, _
                                         Optional ByVal htNames As Hashtable = Nothing) As Boolean
        Try
            Dim pFeatureClass As IFeatureClass
            Dim pRowBuffer As IRow
            Dim pFeatureBuffer As IFeature
            Dim pField As IField
            Dim pFields As IFields
            Dim icnt As Integer
            Dim pFeature As IFeature
            Dim sLengthFdName As String = ""
            Dim sAreaFdName As String = ""
            Dim sUCaseName As String
            Dim sName_new As String
            Dim iSrcIdx As Integer
            Dim bOK As Boolean
            ' For a feature class output, CreateFeature makes the new feature. Its area and length
            ' field names are noted in upper case so the copy loop skips them, since their values
            ' come from the shape.
            If TypeOf pTable Is IFeatureClass Then
                pFeatureClass = pTable
                pFeatureBuffer = pFeatureClass.CreateFeature
                pRowBuffer = pFeatureBuffer
                If TypeOf pRow Is IFeature Then
                    pFeature = pRow
                End If
                If Not pFeatureClass.AreaField Is Nothing Then
                    sAreaFdName = UCase(pFeatureClass.AreaField.Name)
                End If
                If Not pFeatureClass.LengthField Is Nothing Then
                    sLengthFdName = UCase(pFeatureClass.LengthField.Name)
                End If
            Else
                pRowBuffer = pTable.CreateRow
            End If
            pFields = pRowBuffer.Fields
            For icnt = 0 To pFields.FieldCount - 1
                pField = pFields.Field(icnt)
                sName_new = ""
                ' Blob, geometry, OID and GlobalID fields are never copied by value; the geometry
                ' is handled after the loop.
                If Not pField.Type = esriFieldType.esriFieldTypeBlob And _
                    Not pField.Type = esriFieldType.esriFieldTypeGeometry _
                    And Not pField.Type = esriFieldType.esriFieldTypeOID _
                    And Not pField.Type = esriFieldType.esriFieldTypeGlobalID Then
                    ' With htNames, the output field name is the key and its stored value is the
                    ' source field name to read. A missing key gives '' and the field is skipped,
                    ' and in this mode the area, length and exclusion checks are not applied.
                    If Not htNames Is Nothing Then
                        sName_new = HashtableGetString(htNames, pField.Name, "")
                        bOK = True
                    Else
                        sName_new = pField.Name
                        'Check to exclude aream length field
                        sUCaseName = UCase(pField.Name)
                        ' Without htNames, source and output share the field name, and exclusions
                        ' are matched using the upper-case name.
                        If sUCaseName <> sLengthFdName And sUCaseName <> sAreaFdName Then
                            If Not cApExcludedFields Is Nothing Then
                                If cApExcludedFields.GetApFieldByName(sUCaseName) Is Nothing Then
                                    bOK = True
                                Else
                                    bOK = False
                                End If
                            Else
                                bOK = True
                            End If
                        Else
                            bOK = False
                        End If
                    End If
                    If bOK And sName_new <> "" Then
                        ' A name absent from pRow leaves the output field at its default value.
                        iSrcIdx = pRow.Fields.FindField(sName_new)
                        If iSrcIdx >= 0 Then
                            ' A value that cannot be assigned is skipped silently, so one bad
                            ' field does not stop the rest of the row.
                            Try
                                If Not pFeatureBuffer Is Nothing Then
                                    pFeatureBuffer.Value(icnt) = pRow.Value(iSrcIdx)
                                Else
                                    pRowBuffer.Value(icnt) = pRow.Value(iSrcIdx)
                                End If
                            Catch ex1 As Exception
                            End Try
                        End If
                    End If

                End If
            Next icnt
            ' Geometry is copied from the source feature. If pRow is not a feature, pFeature is
            ' Nothing here and the call ends in the error handler, returning False.
            If Not pFeatureBuffer Is Nothing Then
                'reproject if source and output feature are different projection system 
                Dim pDsOutput As ESRI.ArcGIS.Geodatabase.IGeoDataset = pFeatureClass
                Dim pDsSrc As ESRI.ArcGIS.Geodatabase.IGeoDataset = pFeature.Class
                Dim pShapeCopy As ESRI.ArcGIS.Geometry.IGeometry = pFeature.ShapeCopy
                If (pDsOutput.SpatialReference IsNot Nothing) And _
                    (pDsSrc.SpatialReference IsNot Nothing) Then
                    ' Reprojection happens only when both references exist and their names differ.
                    ' The shape copy is first tagged with the source reference so projectGeo
                    ' projects from the right system.
                    If pDsOutput.SpatialReference.Name <> pDsSrc.SpatialReference.Name Then
                        Dim pOSR As ESRI.ArcGIS.Geometry.ISpatialReference = pDsOutput.SpatialReference
                        pShapeCopy.SpatialReference = pDsSrc.SpatialReference
                        pShapeCopy = GeometryHelper.projectGeo(pShapeCopy, pOSR, "", "")
                    End If
                End If
                pFeatureBuffer.Shape = pShapeCopy
                ' Store writes the copied values and shape; True is returned only if no step above
                ' threw.
                pFeatureBuffer.Store()
            Else
                pRowBuffer.Store()
            End If
            Return True
        Catch ex As Exception
            MsgBox("CopyRow2Table: " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a year, month, day, underscore, hour, minute, second stamp and also hands each
    ''' component back through the ByRef parameters; milliseconds go to ms but not into the text.
    ''' For month 3, day 5, hour 7, minute 8, second 9, padding gives '0305_070809' after the year,
    ''' and no padding gives '35_789'.
    ''' </summary>
    Public Shared Function getReportDateTimeAsString(ByVal d As Date, Optional ByVal bPad0 As Boolean = False, _
                                                     Optional ByRef yr As Integer = 0, Optional ByRef mon As Integer = 0, Optional ByRef day As Integer = 0, _
                                                     Optional ByRef hr As Integer = 0, Optional ByRef min As Integer = 0, Optional ByRef s As Integer = 0, _
                                                     Optional ByRef ms As Integer = 0) As String
        yr = d.Year
        mon = d.Month
        day = d.Day
        hr = d.Hour
        min = d.Minute
        s = d.Second
        ms = d.Millisecond
        Dim sb As New StringBuilder(CStr(yr))
        If bPad0 Then
            sb.Append(IIf(mon < 10, "0" & CStr(mon), CStr(mon)))
            sb.Append(IIf(day < 10, "0" & CStr(day), CStr(day)))
            sb.Append("_")
            sb.Append(IIf(hr < 10, "0" & CStr(hr), CStr(hr)))
            sb.Append(IIf(min < 10, "0" & CStr(min), CStr(min)))
            sb.Append(IIf(s < 10, "0" & CStr(s), CStr(s)))
        Else
            sb.Append(CStr(mon))
            sb.Append(CStr(day))
            sb.Append("_")
            sb.Append(CStr(hr))
            sb.Append(CStr(min))
            sb.Append(CStr(s))
        End If


        Return sb.ToString
    End Function
    ''' <summary>
    ''' Table counterpart of CopyFeatureClass2ShapeFile, with the same naming, TrnFields renames,
    ''' exclusions and 10-character unique field names. The differences are that the output name
    ''' defaults to tablename, no geometry field gets a special name, and exceptions are swallowed
    ''' so Nothing is returned with no message.
    ''' </summary>
    Public Shared Function CopyTable2ShapeFileWks(ByVal pTable As ITable, ByVal pWorkspace As IWorkspace, _
                                                      ByRef bExist As Boolean, _
                                                  ByRef htFieldNames As Hashtable, _
                                                  ByVal dParams As ApFramework.dCollection, ByVal cExcludedFields As ApFramework.ApFields, _
                                                      Optional ByVal tablename As String = "", _
                                                      Optional ByVal nameprefix As String = "", Optional ByVal namesuffix As String = "") _
                                                      As ITable
        Try
            Dim pTable_shped As ITable
            Dim pFWS As IFeatureWorkspace
            Dim pFields As IFields = Nothing
            Dim pFields_i As IFields = Nothing
            Dim pClone As IClone
            Dim pTrnFields As TrnFields = Nothing
            Dim pTrnField As TrnField
            Dim pField As IField
            Dim pFieldEdit As IFieldEdit2 = Nothing
            Dim pField_cloned As IField
            Dim icnt As Long
            Dim pGeoDs As IGeoDataset
            Dim TOName As String = Nothing
            Dim CONFIGKEYWORD As String

            Dim pField_i As IField
            Dim pFields2 As IFields
            Dim pField2 As IField
            Dim pFieldsEdit As IFieldsEdit
            Dim pApField As ApFramework.ApField

            If htFieldNames Is Nothing Then htFieldNames = New Hashtable

            With apProgMgr.pUtils
                If Not dParams Is Nothing Then
                    pTrnFields = dParams.GetValue("TRNFIELDS")
                    TOName = dParams.GetValueString("TONAME", "")
                    Dim fieldNames As String = dParams.GetValueString("FDNAME", "")
                    CONFIGKEYWORD = dParams.GetValueString("CONFIGKEYWORD", "")
                End If
                If TOName = "" Then
                    TOName = tablename
                End If
                If namesuffix <> "" Then TOName = TOName & namesuffix
                If nameprefix <> "" Then TOName = nameprefix & TOName

                pFWS = pWorkspace
                ' An existing table under TOName is reused untouched, with bExist True and no
                ' entries added to htFieldNames.
                pTable_shped = .OpenTable(pWorkspace, TOName, "")

                If pTable_shped Is Nothing Then
                    bExist = False
                    pClone = pTable.Fields
                    pFields = pClone.Clone
                    If Not pTrnFields Is Nothing Then
                        For Each pTrnField In pTrnFields
                            icnt = pFields.FindField(pTrnField.FromField)
                            If icnt >= 0 Then
                                pField = pFields.Field(icnt)
                                If pTrnField.FromField <> pTrnField.ToField Then
                                    pFieldEdit = pField
                                    pFieldEdit.AliasName = pTrnField.ToField
                                    pFieldEdit.Name = pTrnField.ToField
                                End If
                            End If
                        Next
                    End If
                    pClone = pFields
                    'Adding Code To Delete Excluded Fields In ApFields
                    If Not cExcludedFields Is Nothing AndAlso cExcludedFields.Count > 0 Then
                        pFields2 = pClone.Clone
                        pFieldsEdit = pFields2
                        For Each pApField In cExcludedFields.Values
                            pApField.index = pFields2.FindField(pApField.Name)
                            If pApField.index >= 0 Then
                                pField2 = pFields2.Field(pApField.index)
                                pFieldsEdit.DeleteField(pField2)
                            End If
                        Next pApField
                    End If
                    If pFields2 Is Nothing Then
                        pFields2 = pClone.Clone
                        pFieldsEdit = pFields2
                    End If
                    'Check Field Name 
                    For i = 0 To pFields2.FieldCount - 1
                        pField_cloned = pFields2.Field(i)
                        ' Only OID fields keep their names; any other field goes through the same
                        ' shortening, including a geometry field if pTable has one, and is
                        ' recorded in htFieldNames.
                        Select Case pField_cloned.Type
                            Case esriFieldType.esriFieldTypeOID

                            Case Else
                                Dim fdName As String = pField_cloned.Name
                                Dim s As String = fdName
                                If fdName.Length >= 10 Then
                                    s = getUniqueName1(htFieldNames, Replace(fdName.Substring(0, 10), ".", "_"))
                                End If

                                s = Replace(s, ".", "_")
                                CType(pField_cloned, IFieldEdit).Name = s
                                HashtableAddValue(htFieldNames, fdName, s, False)
                        End Select
                    Next i
                    ' The table is created from pFields2, so its columns carry the shortened names
                    ' recorded above.
                    pTable_shped = pFWS.CreateTable(TOName, pFields2, Nothing, Nothing, "")
                Else
                    bExist = True
                End If
                Return pTable_shped
            End With

        Catch ex As Exception
        End Try
    End Function
    '*** Copy Table2Database Function
    Public Shared Function CopyTableRoot(ByVal pTable As ITable, ByVal pWorkspace As IWorkspace, _
                                                      ByRef bExist As Boolean, _
                                                  ByVal dParams As ApFramework.dCollection, ByVal cExcludedFields As ApFramework.ApFields, _
                                                  Optional ByVal tablename As String = "") As ITable
        ' Opens or creates a table like CopyTable2ShapeFileWks, but keeps field names as they are
        ' after TrnFields renames and exclusions. It records no name mapping and applies no prefix
        ' or suffix. CreateTable gets the source table's CLSID and extension CLSID plus the
        ' CONFIGKEYWORD parameter, so the new table uses the same class identifiers as the source.
        ' Errors are shown in a message box and Nothing is returned.
        Try
            Dim pTable_shped As ITable
            Dim pFWS As IFeatureWorkspace
            Dim pFields As IFields = Nothing
            Dim pClone As IClone
            Dim pTrnFields As TrnFields = Nothing
            Dim pTrnField As TrnField
            Dim pField As IField
            Dim pFieldEdit As IFieldEdit2 = Nothing
            Dim TOName As String = ""
            Dim CONFIGKEYWORD As String

            Dim pField_i As IField
            Dim pFields2 As IFields
            Dim pField2 As IField
            Dim pFieldsEdit As IFieldsEdit
            Dim pApField As ApFramework.ApField

            With apProgMgr.pUtils
                If Not dParams Is Nothing Then
                    pTrnFields = dParams.GetValue("TRNFIELDS")
                    TOName = dParams.GetValueString("TONAME", "")
                    Dim fieldNames As String = dParams.GetValueString("FDNAME", "")
                    CONFIGKEYWORD = dParams.GetValueString("CONFIGKEYWORD", "")
                End If
                ' TONAME from dParams wins; tablename is used only when it is absent or empty.
                If TOName = "" Then
                    TOName = tablename
                End If

                pFWS = pWorkspace
                pTable_shped = .OpenTable(pWorkspace, TOName, "")

                If pTable_shped Is Nothing Then
                    bExist = False
                    pClone = pTable.Fields
                    pFields = pClone.Clone
                    If Not pTrnFields Is Nothing Then
                        For Each pTrnField In pTrnFields
                            Dim icnt As Long = pFields.FindField(pTrnField.FromField)
                            If icnt >= 0 Then
                                pField = pFields.Field(icnt)
                                If pTrnField.FromField <> pTrnField.ToField Then
                                    pFieldEdit = pField
                                    pFieldEdit.AliasName = pTrnField.ToField
                                    pFieldEdit.Name = pTrnField.ToField

                                End If
                            End If
                        Next
                    End If
                    pClone = pFields

                    'Adding Code To Delete Excluded Fields In ApFields
                    If Not cExcludedFields Is Nothing AndAlso cExcludedFields.Count > 0 Then
                        pFields2 = pClone.Clone
                        pFieldsEdit = pFields2
                        For Each pApField In cExcludedFields.Values
                            pApField.index = pFields2.FindField(pApField.Name)
                            If pApField.index >= 0 Then
                                pField2 = pFields2.Field(pApField.index)
                                pFieldsEdit.DeleteField(pField2)
                            End If
                        Next pApField
                    End If
                    ' Without exclusions a plain clone of the renamed fields is used for creation.
                    If pFields2 Is Nothing Then pFields2 = pClone.Clone
                    bExist = False
                    pTable_shped = pFWS.CreateTable(TOName, pFields2, pTable.CLSID, pTable.EXTCLSID, CONFIGKEYWORD)
                Else
                    bExist = True
                End If
                Return pTable_shped
            End With

        Catch ex As Exception
            MsgBox("CopyTableRoot: " & ex.ToString)
        End Try
    End Function


End Class
