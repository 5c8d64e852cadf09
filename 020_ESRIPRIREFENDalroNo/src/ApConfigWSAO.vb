' Shared helpers for an ArcGIS-based data service: reformatting dates, zipping a file, sending
' mail through SMTP, opening or creating geodatabase and shapefile workspaces, building field sets
' and feature classes, and assigning time-series type IDs in an OLE DB table. OpenVectorWorkSpace
' picks the Access, SDE, file-geodatabase or shapefile opener from the location text, and
' Try2OpenOrCreateFileGDB builds on Try2OpenFileGDB. WMSFields2IFields assembles fields through
' CreateField into an IFields of the kind CreateWorkspaceFeatureClass accepts. Most methods catch
' their own exceptions, log through write2Log, and hand back Nothing, the input, or a flag instead
' of throwing. The mail settings and field index are shared state for every caller in the process.
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.IO
Imports System.Data.OleDb

Public Class ApConfigWSAO
    Inherits ApConfigWS

    ''' <summary>
    ''' The members carry explicit numbers, so a stored or passed integer maps to the same member.
    ''' </summary>
    Public Enum RefType As Integer
        SOAP = 0
        LOCAL = 1
        WEB = 2
    End Enum

    ''' <summary>
    ''' Read here only to add the initialized product to the Access-open failure log; while it is
    ''' Nothing that part of the message is empty.
    ''' </summary>
    Private Shared pAO As ESRI.ArcGIS.esriSystem.IAoInitialize
    ''' <summary>
    ''' Public and mutable, so any caller can change the name other code reads.
    ''' </summary>
    Public Shared WSName As String = "ApHydroWS"
    ''' <summary>
    ''' SendEmail reads the host through EmailHost at call time, so a new value set through the
    ''' property applies to the next send.
    ''' </summary>
    Private Shared sEmailHost As String = "smtp.mail.example"
    Private Shared sEmailFrom As String = "noreply@mail.example"
    ''' <summary>
    ''' Backing store for TableFieldIndex.
    ''' </summary>
    Private Shared mTableFieldIndex As Dictionary(Of String, ApFields)

    Public Shared ReadOnly Property TableFieldIndex() As Dictionary(Of String, ApFields)
        Get
            ' Created on first read, so callers never get Nothing back; the entries are whatever
            ' callers add.
            If mTableFieldIndex Is Nothing Then mTableFieldIndex = New Dictionary(Of String, ApFields)
            Return mTableFieldIndex
        End Get
    End Property

    Public Shared Property EmailHost() As String
        Get
            Return sEmailHost
        End Get
        Set(ByVal value As String)
            sEmailHost = value
        End Set
    End Property

    Public Shared Property EmailFrom() As String
        Get
            Return sEmailFrom
        End Get
        Set(ByVal value As String)
            sEmailFrom = value
        End Set
    End Property

    ''' <summary>
    ''' this function change object date into yyyy-mm-dd
    ''' </summary>
    Public Shared Function ToWaterOneFlowDate(ByVal oDate As Date) As String
        ' Each part is padded by hand instead of using a format string: month 3 and day 7 become
        ' "03" and "07". The year is written as CStr gives it, without padding.
        Dim sDate As String = oDate.ToString
        Dim sMonth, sDay, sYear As String
        Dim iMonth As Integer = oDate.Month
        Dim iDay As Integer = oDate.Day
        Dim iYear As Integer = oDate.Year
        If iMonth < 10 Then
            sMonth = "0" & CStr(iMonth)
        Else
            sMonth = CStr(iMonth)
        End If
        If iDay < 10 Then
            sDay = "0" & CStr(iDay)
        Else
            sDay = CStr(iDay)
        End If
        sYear = CStr(iYear)
        Return sYear & "-" & sMonth & "-" & sDay
    End Function

    ''' <summary>
    ''' this function change mm/dd/yyyy to yyyy-mm-dd
    ''' </summary>
    Public Shared Function ToWaterOneFlowDate(ByVal sDate As String) As String
        Dim vDateArray() As String
        Dim sMonth, sDay, sYear, sNewDate As String
        sNewDate = sDate
        ' Everything after the first space, such as a time of day, is dropped before the slash
        ' split.
        vDateArray = sDate.Split(" ".ToCharArray)
        sDate = vDateArray(0)
        vDateArray = sDate.Split("/".ToCharArray)
        ' Only a three-part m/d/y string is rebuilt; "3/7/yyyy 10:00" gives "yyyy-03-07". Any
        ' other shape returns the input unchanged, time part included.
        If vDateArray.Length = 3 Then
            sMonth = IIf(vDateArray(0).Length < 2, "0" & vDateArray(0), vDateArray(0))
            sDay = IIf(vDateArray(1).Length < 2, "0" & vDateArray(1), vDateArray(1))
            sYear = vDateArray(2)
            sNewDate = sYear & "-" & sMonth & "-" & sDay
        End If
        Return sNewDate
    End Function

    Public Shared Function AddToZip(ByVal PathName As String, ByVal FileName As String, _
                                 Optional ByVal bDeleteOrg As Boolean = False, Optional ByRef sMsg As String = "") As String
        Dim lTimer As Int64 = Date.Now.Ticks
        Dim sInfile As String
        ' A trailing backslash is added so the folder and file name join into a path.
        PathName = IIf(PathName.EndsWith("\"), PathName, PathName & "\")
        sInfile = PathName & FileName
        Try
            Dim fs As FileStream = File.OpenRead(sInfile)
            Dim data() As Byte = Nothing
            Try
                ' ReDim takes the upper bound, so Length - 1 gives an array of exactly Length
                ' bytes. CInt throws for a file too large for Int32, and that lands in the outer
                ' Catch.
                ReDim data(CInt(fs.Length) - 1)
                fs.Read(data, 0, data.Length)
            Finally
                fs.Close()
            End Try
            Dim sEntryName As String = ""
            ' The zip sits in the same folder and shares the file's base name: "data.txt" and
            ' "data" both give "data.zip".
            Dim zipName As String = System.IO.Path.ChangeExtension(FileName, "zip")
            Dim ZipStrm As ICSharpCode.SharpZipLib.Zip.ZipOutputStream = _
             New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(PathName & zipName))
            Try
                ' SharpZipLib uses levels 0 to 9, so 5 sits between speed and size.
                ZipStrm.SetLevel(5)
                ' sEntryName is passed by reference to ApConfigBasic.GetPathName, and whatever it
                ' holds afterwards becomes the prefix of the entry name. The reassigned PathName
                ' is not used again because the zip file already exists.
                PathName = ApConfigBasic.GetPathName(PathName, sEntryName, "\")
                Dim ze As ICSharpCode.SharpZipLib.Zip.ZipEntry = _
                New ICSharpCode.SharpZipLib.Zip.ZipEntry(sEntryName & FileName)

                ZipStrm.PutNextEntry(ze)
                ZipStrm.Write(data, 0, data.Length)
                ' Finish writes the zip's closing directory, and only then does Close release the
                ' file.
                ZipStrm.Finish()
            Finally
                ZipStrm.Close()
            End Try
            ' The original is deleted only after the zip stream is closed. A failed delete is
            ' added to sMsg, and the zip name is still returned.
            If bDeleteOrg = True Then
                Try
                    File.Delete(sInfile)
                Catch ex As Exception
                    sMsg = sMsg & ex.Message
                    write2Log(":" & ex.Message & ", " & ex.StackTrace)
                End Try
            End If
            Return zipName
        Catch ex As Exception
            sMsg = sMsg & ex.Message
            write2Log("Add2Zip:" & ex.ToString)
            ' On any failure before that point the caller gets back the unzipped file name and can
            ' keep using the original. Error text accumulates in the ByRef sMsg.
            Return FileName
        Finally
            ' Runs on success and on failure; write2Log receives lTimer so it can report elapsed
            ' time when bit 1 of ProgDebugLevel is set.
            If (ProgDebugLevel And 1) = 1 Then write2Log("AddToZip: ", False, lTimer)
        End Try
    End Function

    ''' <summary>
    ''' Returns the recipient unchanged on success or on an empty recipient. On failure it returns
    ''' the recipient with " ex:" and the error message appended, so callers detect failure by
    ''' comparing the result with what they passed.
    ''' </summary>
    Public Shared Function SendEmail(ByVal sToEmail As String, ByVal sMsg As String, ByVal sSubject As String) As String
        Try
            If sToEmail = "" Then 'nothing need to be sent
            Else
                Dim sHost, sFrom As String
                sHost = EmailHost
                sFrom = EmailFrom
                ' Host and sender are read from the shared properties at send time. No port or
                ' credentials are set on the client.
                Dim client As New System.Net.Mail.SmtpClient(sHost)
                Dim mail As New System.Net.Mail.MailMessage(sFrom, sToEmail, sSubject, sMsg)
                client.Send(mail)
            End If
        Catch ex As Exception
            sToEmail = sToEmail & " ex:" & ex.Message
            write2Log("SendEmail:" & ex.Message & ", " & ex.StackTrace)
        Finally
        End Try
        Return sToEmail
    End Function

    ''' <summary>
    ''' Opens an Access-based personal geodatabase, or returns Nothing after logging. Neither ByRef
    ''' argument is modified.
    ''' </summary>
    Public Shared Function OpenAccessWorkSpace(ByRef sLocation As String, ByRef hParentHwnd As Integer) As ESRI.ArcGIS.Geodatabase.Workspace
        Dim pWorkspaceFactory As IWorkspaceFactory = Nothing
        Try
            pWorkspaceFactory = New AccessWorkspaceFactory
            Return pWorkspaceFactory.OpenFromFile(sLocation, hParentHwnd)
        Catch ex As Exception
            ' The license hint is there because a failed open is logged together with the
            ' initialized product when one is known.
            write2Log("OpenAccessWorkspace:" & ex.ToString & vbCrLf & "Check license file" & If(pAO Is Nothing, "", CStr(pAO.InitializedProduct())))
            Return Nothing
        Finally
            If Not (pWorkspaceFactory Is Nothing) Then
                ' The factory COM object is released whether or not the open succeeded. The
                ' workspace that was returned stays with the caller.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspaceFactory)
                pWorkspaceFactory = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the opened file geodatabase, or Nothing after logging if the open throws.
    ''' </summary>
    Public Shared Function OpenFileGDB(ByVal sFileName As String, ByVal hwnd As Integer) As IWorkspace2
        Dim pWorkspace As IWorkspace2 = Nothing
        Dim pWorkspaceFactory2 As IWorkspaceFactory2 = Nothing
        Try
            pWorkspaceFactory2 = New FileGDBWorkspaceFactory
            pWorkspace = pWorkspaceFactory2.OpenFromFile(sFileName, hwnd)
        Catch ex As Exception
            write2Log("OpenFileGDB,-175 " & ex.Message, False)
        Finally
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspaceFactory2)
            pWorkspaceFactory2 = Nothing
        End Try
        Return pWorkspace
    End Function

    ''' <summary>
    ''' Starts from the feature-class required fields (object ID and shape), adds an integer
    ''' FD_HYDROID field, then copies each source field. If an exception occurs partway, the fields
    ''' added so far are still returned.
    ''' </summary>
    Public Shared Function WMSFields2IFields(ByVal WMSFields As ValdeRo.Fields, ByVal pSpRef As ISpatialReference) As ESRI.ArcGIS.Geodatabase.IFields
        Dim pFieldsEdit As IFieldsEdit
        Dim pField As ValdeRo.Field
        Dim pFldEdit As IFieldEdit
        Dim pFieldDes As IFeatureClassDescription = New FeatureClassDescription
        Dim pFields As IFields = pFieldDes.RequiredFields
        pFieldsEdit = pFields
        ' The shape field is found by the name the description reports, and its geometry
        ' definition is edited in place further down.
        Dim iShapeField As Integer = pFields.FindField(pFieldDes.ShapeFieldName)
        Dim pGeoField As IField = pFields.Field(iShapeField)

        ' FD_HYDROID is added first and marked not nullable, so it comes directly after the
        ' required fields.
        pFldEdit = CreateField(FD_HYDROID, esriFieldType.esriFieldTypeInteger, FD_HYDROID, Nothing, False)
        pFieldsEdit.AddField(pFldEdit)

        Try
            For j As Integer = 0 To (WMSFields.FieldArray.Length - 1)
                pField = WMSFields.FieldArray.GetValue(j)
                ' A source field that has a geometry definition is not added as a new field; it
                ' only reconfigures the existing shape field.
                If (Not (pField.GeometryDef Is Nothing)) Then
                    Select Case pField.GeometryDef.GeometryType
                        Case ValdeRo.esriGeometryType.esriGeometryNull

                        Case ValdeRo.esriGeometryType.esriGeometryPoint

                    End Select

                    Dim pGeometryDefEdit As IGeometryDefEdit
                    pGeometryDefEdit = pGeoField.GeometryDef
                    ' Whatever geometry type the source declares, the shape field is set to point,
                    ' with no M values, one grid level and the caller's spatial reference.
                    pGeometryDefEdit.GeometryType = esriGeometryType.esriGeometryPoint
                    pGeometryDefEdit.HasM = False
                    pGeometryDefEdit.GridCount = 1
                    pGeometryDefEdit.SpatialReference = pSpRef
                ElseIf (pField.Type = ValdeRo.esriFieldType.esriFieldTypeOID) Then

                Else
                    ' Copied fields are not nullable and keep the source name, alias, length and
                    ' precision. The source type is passed to CreateField as the ESRI field type.
                    pFldEdit = CreateField(pField.Name, pField.Type, pField.AliasName, Nothing, False, pField.Length, pField.Precision)
                    pFieldsEdit.AddField(pFldEdit)
                End If

            Next
        Catch ex As Exception
            write2Log("WMSFields2IFields: " & ex.Message)
        Finally

        End Try

        Return pFieldsEdit
    End Function

    Public Shared Function CreateWorkspaceFeatureClass(ByRef pFeatureWorkspace As IFeatureWorkspace, _
                            ByRef sName As String, ByRef pFields As ESRI.ArcGIS.Geodatabase.IFields, _
                            Optional ByRef pCLSID As ESRI.ArcGIS.esriSystem.UID = Nothing, _
                            Optional ByRef pCLSEXT As ESRI.ArcGIS.esriSystem.UID = Nothing, _
                            Optional ByRef intFeatureType As Short = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, _
                            Optional ByRef shpFieldName As String = "SHAPE", Optional ByRef ConfigKeyWord As String = "") As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureClass As IFeatureClass = Nothing
        Try
            ' The doubled quote inside the literal puts one double-quote character in the set,
            ' alongside the space, hyphen and slash.
            Dim sBadChars As String = "!~#$%^&*()-+= `/?><,';:"""
            ' sName is ByRef, so the caller sees the cleaned name. If the name is still rejected
            ' after cleaning, nothing is created and Nothing is returned.
            If Not ApConfigBasic.FileNameOk(sName, sBadChars) Then
                sName = StringReplaceCharsIndiv(sName, sBadChars, "")
            End If
            If ApConfigBasic.FileNameOk(sName, sBadChars) Then
                pFeatureClass = pFeatureWorkspace.CreateFeatureClass(sName, pFields, pCLSID, pCLSEXT, intFeatureType, shpFieldName, ConfigKeyWord)
                ' The alias is set only for workspaces that are not file-system (shapefile)
                ' workspaces. If AlterAliasName throws, the class already created is still
                ' returned.
                If (CType(pFeatureWorkspace, IWorkspace).Type <> esriWorkspaceType.esriFileSystemWorkspace) Then
                    Dim pClassSchemaEdit As IClassSchemaEdit = pFeatureClass
                    pClassSchemaEdit.AlterAliasName(sName)
                End If
            End If
        Catch ex As Exception

            write2Log("CreateWorkspaceFeatureClass: CheckAccessibility of TargetLocation. " & ex.ToString)
        End Try
        Return pFeatureClass
    End Function

    ''' <summary>
    ''' Builds one field definition, or returns Nothing if any property assignment throws. The
    ''' length and precision defaults of 10 apply only when the caller omits them.
    ''' </summary>
    Public Shared Function CreateField(ByVal strName As String, _
                  ByVal FieldType As ESRI.ArcGIS.Geodatabase.esriFieldType, _
                  Optional ByVal strAliasName As String = "", _
                  Optional ByVal geoDef As IGeometryDef = Nothing, _
                  Optional ByVal blnNullable As Boolean = True, _
                  Optional ByVal intLength As Integer = 10, _
                  Optional ByVal intPrecision As Integer = 10) As ESRI.ArcGIS.Geodatabase.IField

        Dim pField As IField
        Try

            pField = New Field
            With pField
                Dim pFieldEdit As IFieldEdit = pField
                '-- Set field properties 
                Dim pFieldEdit2 As IFieldEdit2 = pFieldEdit
                pFieldEdit2.Name = strName
                pFieldEdit2.Type = FieldType
                ' An empty alias falls back to the field name.
                If strAliasName = "" Then
                    pFieldEdit.AliasName = strName
                Else
                    pFieldEdit.AliasName = strAliasName
                End If
                ' Nullability is left at its default for object-ID fields.
                If FieldType <> esriFieldType.esriFieldTypeOID Then
                    pFieldEdit.IsNullable = blnNullable
                End If
                ' Length and precision are set for every type except geometry, and only geometry
                ' fields receive geoDef.
                If FieldType <> esriFieldType.esriFieldTypeGeometry Then
                    pFieldEdit.Length = intLength
                    pFieldEdit.Precision = intPrecision
                End If
                If (FieldType = esriFieldType.esriFieldTypeGeometry) AndAlso (Not geoDef Is Nothing) Then
                    pFieldEdit.GeometryDef = geoDef
                End If
            End With
        Catch ex As Exception
            pField = Nothing
        End Try
        Return pField
    End Function

    ''' <summary>
    ''' Turns "yyyy-mm-ddThh:mm:ss" into "yyyy-mm-dd hh:mm:ss" when bAddTime is set, and into
    ''' "yyyy-mm-dd" otherwise. Input without a T comes back unchanged. Replace changes every T, not
    ''' just the first.
    ''' </summary>
    Public Shared Function FromWaterOneFlowDate(ByVal sDate As String, Optional ByVal bAddTime As Boolean = False) As String
        FromWaterOneFlowDate = sDate
        Try
            If bAddTime Then
                FromWaterOneFlowDate = sDate.Replace("T", " ")
            Else
                FromWaterOneFlowDate = sDate.Split("T".ToCharArray)(0)
            End If
        Catch ex As Exception
            ' A Nothing input makes Replace or Split throw, and that input is returned as is.
            FromWaterOneFlowDate = sDate
        End Try
    End Function

    ''' <summary>
    ''' Returns a table that maps each DataItem's Variable to its TSTYPEID, inserting a new row for
    ''' variables that are not yet stored. The connection is opened if closed and left open for the
    ''' caller.
    ''' </summary>
    Public Shared Function ExportTSTypeInfo(ByVal htWSDLs As Hashtable, ByVal oConn As OleDbConnection, ByVal TsTypeInfoTable As String) As Hashtable
        Dim oCmd As OleDbCommand = Nothing
        Dim htTypeInfo As New Hashtable
        Dim hRet As Integer = 0
        Dim vDIs As List(Of DataItem)
        Dim sCntSql, sMaxSql, sInsertSql, sWhere As String
        Dim lTimer As Int64 = Date.Now.Ticks
        Try
            oCmd = New OleDbCommand
            oCmd.Connection = oConn

            If oConn.State = ConnectionState.Closed Then oConn.Open()
            oCmd.CommandType = CommandType.Text
            sCntSql = "SELECT COUNT(*) FROM " & TsTypeInfoTable
            sMaxSql = "SELECT MAX(TSTYPEID) FROM " & TsTypeInfoTable
            ' OLE DB binds ? placeholders by position, not by parameter name, and a single-value
            ' IN behaves like equality.
            sWhere = " WHERE VARIABLE IN (?)"
            sInsertSql = "INSERT INTO " & TsTypeInfoTable & " (TSTYPEID,VARIABLE) VALUES ("
            Dim sSQL As String
            For Each o As Object In htWSDLs.Keys
                ' Keys whose value comes back as Nothing are skipped.
                vDIs = ApConfigBasic.HashtableGetValue(htWSDLs, o, , True)
                If Not vDIs Is Nothing Then
                    For Each vDI As DataItem In vDIs
                        Try
                            sSQL = sWhere
                            Dim sCntCmd As String = sCntSql & sSQL
                            oCmd.Parameters.Clear()
                            ' Concatenating "" turns a Nothing Variable into an empty string.
                            oCmd.Parameters.AddWithValue("@VARIABLE", vDI.Variable & "")
                            Try
                                oCmd.CommandText = sCntCmd
                                hRet = oCmd.ExecuteScalar
                            Catch ex As Exception
                                ' If the count query fails, the variable is treated as absent and
                                ' an insert is attempted.
                                hRet = -1
                            End Try
                            If hRet <= 0 Then
                                Dim sMaxCmd As String = sMaxSql
                                oCmd.CommandText = sMaxCmd
                                oCmd.Parameters.Clear()
                                Try
                                    ' On an empty table MAX returns DBNull, the conversion to
                                    ' Integer throws, and hRet becomes 0. The first ID is
                                    ' therefore 1; with a current maximum of 41 the new ID is 42.
                                    hRet = oCmd.ExecuteScalar
                                Catch ex As Exception
                                    hRet = 0
                                End Try
                                hRet += 1
                                ' The ID is written into the SQL text, and the variable is bound
                                ' again because Clear removed it for the MAX query.
                                Dim sInsCmd As String = sInsertSql & CStr(hRet) & ",?)"
                                oCmd.CommandText = sInsCmd
                                oCmd.Parameters.AddWithValue("@VARIABLE", vDI.Variable & "")
                                oCmd.ExecuteNonQuery()
                                ApConfigBasic.HashtableAddValue(htTypeInfo, vDI.Variable, hRet)
                            Else
                                ' A variable that appears again in this run, or was inserted
                                ' earlier in it, is already a key and causes no second query.
                                If Not htTypeInfo.ContainsKey(vDI.Variable) Then
                                    ' This reuses the parameter the count query bound, which is
                                    ' still on the command.
                                    Dim sSelCmd As String = "SELECT TSTYPEID FROM " & TsTypeInfoTable & sSQL
                                    oCmd.CommandText = sSelCmd
                                    hRet = oCmd.ExecuteScalar()
                                    ApConfigBasic.HashtableAddValue(htTypeInfo, vDI.Variable, hRet)
                                End If
                            End If

                        Catch ex As Exception
                            ' A failure on one item is swallowed and the loop continues with the
                            ' next; that item may be missing from the result.
                            hRet = 1
                        Finally
                        End Try
                    Next
                End If
            Next
        Catch ex As Exception
            ' Outer errors are logged only when bit 32 of WebDebug is set; timing is logged when
            ' bit 1 is set.
            If (WebDebug And 32) = 32 Then write2Log("ExportTSTypeInfo:" & ex.Message & ", " & ex.StackTrace, True)
        Finally

            If Not oCmd Is Nothing Then
                oCmd.Dispose()
            End If
            If (WebDebug And 1) = 1 Then write2Log("ExportTSTypeInfo:", True, lTimer)
            GC.Collect()
        End Try
        Return htTypeInfo
    End Function

    ''' <summary>
    ''' Returns Nothing when the class does not exist or cannot be opened, so callers can probe
    ''' before creating.
    ''' </summary>
    Public Shared Function GetFeatureClassInWorkspace(ByRef pFeatureWorkspace As IFeatureWorkspace, ByVal sName As String) As IFeatureClass
        Dim pFeatureClass As IFeatureClass
        Try
            pFeatureClass = pFeatureWorkspace.OpenFeatureClass(sName)
        Catch ex As Exception
            pFeatureClass = Nothing
        End Try
        Return pFeatureClass
    End Function

    ''' <summary>
    ''' Builds a ring lower-left, upper-left, upper-right, lower-right and back to lower-left,
    ''' closed by repeating the first point. For (0,0)-(2,1) the vertices are
    ''' (0,0),(0,1),(2,1),(2,0),(0,0). No spatial reference is set.
    ''' </summary>
    Public Shared Function Rect2Polygon(ByVal dXLL As Double, ByVal dYLL As Double, ByVal dXUR As Double, ByVal dYUR As Double) As IPolygon
        Try
            Rect2Polygon = New PolygonClass
            Dim pPointCollection As IPointCollection
            pPointCollection = Rect2Polygon
            Dim pPoint As IPoint = New PointClass
            pPoint.X = dXLL
            pPoint.Y = dYLL
            pPointCollection.AddPoint(pPoint)
            pPoint = New PointClass
            pPoint.X = dXLL
            pPoint.Y = dYUR
            pPointCollection.AddPoint(pPoint)
            pPoint = New PointClass
            pPoint.X = dXUR
            pPoint.Y = dYUR
            pPointCollection.AddPoint(pPoint)
            pPoint = New PointClass
            pPoint.X = dXUR
            pPoint.Y = dYLL
            pPointCollection.AddPoint(pPoint)
            pPoint = New PointClass
            pPoint.X = dXLL
            pPoint.Y = dYLL
            pPointCollection.AddPoint(pPoint)
        Catch ex As Exception
            Rect2Polygon = Nothing
        Finally

        End Try
    End Function

    Public Shared Function OpenVectorWorkSpace(ByVal sLocation As String, ByVal hParentHwnd As Integer) As ESRI.ArcGIS.Geodatabase.Workspace
        Try
            ' Matching is case-insensitive and finds the extension anywhere in the path, and SDE
            ' is checked before MDB and GDB, so a path containing ".sde" anywhere goes to the SDE
            ' opener.
            Dim sTmp As String = UCase(sLocation)
            Dim sMDB As String = ".MDB"
            Dim sSDE As String = ".SDE"
            Dim sGDB As String = ".GDB"
            Dim iSDEPos As Short = InStr(sTmp, sSDE)
            Dim iMDBPos As Short = InStr(sTmp, sMDB)
            Dim iGDBPos As Short = InStr(sTmp, sGDB)

            If iSDEPos > 0 Then 'SDE
                Return OpenSDEWorkspaceFromFile(sLocation)
            ElseIf iMDBPos > 0 Then
                Return OpenAccessWorkSpace(sLocation, hParentHwnd)
            ElseIf iGDBPos > 0 Then

                Dim iStartPos As Short = InStrRev(sTmp, "\")
                Dim sPath As String = Left(sTmp, iStartPos)
                Dim sName As String = Right(sTmp, Len(sTmp) - iStartPos)
                ' The file-geodatabase branch passes a window handle of 0 rather than hParentHwnd.
                ' Anything with none of the three extensions is opened as a shapefile folder.
                Return Try2OpenFileGDB(sLocation, 0)
            Else
                Return OpenShapeFileWorkSpace(sLocation, hParentHwnd)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens path plus name as a file geodatabase, or creates it if the open fails. bExist reports
    ''' whether it was already there, and it is also False after any exception.
    ''' </summary>
    Public Shared Function Try2OpenOrCreateFileGDB(ByVal sPath As String, ByVal sName As String, _
                        ByVal hwnd As Integer, ByRef bExist As Boolean, ByVal pConnectionProperties As IPropertySet, _
                        Optional ByVal bSilent As Boolean = True) As IWorkspace2
        Dim pWorkspace As IWorkspace2 = Nothing
        Dim pWorkspaceFactory2 As IWorkspaceFactory2 = Nothing
        Try

            pWorkspaceFactory2 = New FileGDBWorkspaceFactory
            sPath = IIf(Right(sPath, 1) = "\", sPath, sPath & "\")
            pWorkspace = Try2OpenFileGDB(sPath & sName, hwnd)
            Dim bMakeSureDirExist As Boolean
            If pWorkspace Is Nothing Then 'create new
                bExist = False
                If Trim(sName) = "" Then
                    ' With a blank name and bSilent set, nothing is created and Nothing is
                    ' returned. A blank name with bSilent cleared still goes ahead with creation.
                    If bSilent Then bMakeSureDirExist = False Else bMakeSureDirExist = True
                Else
                    bMakeSureDirExist = True
                End If
                If bMakeSureDirExist Then
                    ' The folder must exist before the factory can create a geodatabase inside it.
                    ApConfigBasic.MakeSureDirExist(sPath, bMakeSureDirExist)
                    Dim pWorkspaceName As IWorkspaceName = pWorkspaceFactory2.Create(sPath, sName, pConnectionProperties, hwnd)
                    Dim pName As IName = pWorkspaceName
                    ' Create returns only a name object, so the new workspace is opened through
                    ' IName.
                    pWorkspace = pName.Open
                Else
                    pWorkspace = Nothing
                End If
            Else
                bExist = True
            End If

        Catch ex As Exception
            write2Log("Try2OpenOrCreateFileGDB,-9486 " & ex.Message)
            bExist = False
        Finally
            If Not (pWorkspaceFactory2 Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspaceFactory2)
                pWorkspaceFactory2 = Nothing
            End If
        End Try
        Return pWorkspace
    End Function

    ''' <summary>
    ''' Returns Nothing after logging if the open fails. Try2OpenOrCreateFileGDB and
    ''' OpenVectorWorkSpace depend on that to detect a missing geodatabase.
    ''' </summary>
    Public Shared Function Try2OpenFileGDB(ByVal sFileName As String, ByVal hwnd As Integer) As IWorkspace2
        Dim pWorkspace As IWorkspace2 = Nothing
        Dim pWorkspaceFactory2 As IWorkspaceFactory2 = Nothing
        Try
            pWorkspaceFactory2 = New FileGDBWorkspaceFactory
            pWorkspace = pWorkspaceFactory2.OpenFromFile(sFileName, hwnd)
        Catch ex As Exception
            write2Log("Try2OpenFileGDB,-9511 " & ex.Message)
        Finally
            If Not (pWorkspaceFactory2 Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspaceFactory2)
                pWorkspaceFactory2 = Nothing
            End If
        End Try
        Return pWorkspace
    End Function

    ''' <summary>
    ''' sLocation is first treated as a connection file. If that throws, the same text is tried as a
    ''' connection string, and if both fail a message box shows the second error and Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function OpenSDEWorkspaceFromFile(ByVal sLocation As String) As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pWorkspace As IWorkspace = Nothing
        Try
            Dim pFact As IWorkspaceFactory
            pFact = New SdeWorkspaceFactoryClass()
            pWorkspace = pFact.OpenFromFile(sLocation, 0)
        Catch ex As Exception
            Try
                Dim pFact2 As IWorkspaceFactory2 = New SdeWorkspaceFactory()
                pWorkspace = pFact2.OpenFromString(sLocation, 0)
            Catch ex2 As Exception
                MsgBox(ex2.ToString)
            End Try
        End Try
        Return pWorkspace
    End Function

    Public Shared Function OpenShapeFileWorkSpace(ByVal sLocation As String, ByVal hParentHwnd As Integer) As ESRI.ArcGIS.Geodatabase.Workspace
        Dim pWorkspace As IWorkspace
        Try
            Dim pPropset As IPropertySet = New PropertySetClass
            ' A shapefile workspace is a folder; the trailing backslash is added before it is
            ' given as the DATABASE property.
            sLocation = IIf(Right(sLocation, 1) = "\", sLocation, sLocation & "\")
            pPropset.SetProperty("DATABASE", sLocation)
            Dim pWorkspaceFactory As IWorkspaceFactory = New ShapefileWorkspaceFactory

            pWorkspace = pWorkspaceFactory.Open(pPropset, hParentHwnd)
            Return pWorkspace
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits text like "Q15min" by character: letters before any digit go to sHead ("Q"), digits
    ''' and dots to sTSStep ("15"), and letters after the step to sTSUnit ("min"). The ByRef outputs
    ''' are appended to rather than reset, so callers must pass them empty.
    ''' </summary>
    Public Shared Function StringToTSUnits(ByVal sValue As String, ByRef sHead As String, ByRef sTSStep As String, ByRef sTSUnit As String) As Boolean
        StringToTSUnits = True
        Try
            Dim vValueArray() As Char = sValue.ToCharArray
            Dim vChar As Char
            Dim iTmp As Integer = 0
            For j As Integer = 0 To vValueArray.Length - 1
                Try
                    vChar = vValueArray(j)
                    If Integer.TryParse(CStr(vChar), iTmp) = False AndAlso CStr(vChar) <> "." Then
                        ' Because an empty sHead is filled first, "15min" gives step "15" and head
                        ' "min" with an empty unit. A later digit joins the step, so "Q15min2"
                        ' gives step "152". A minus sign counts as a letter.
                        If sHead = "" Then
                            sHead = CStr(vChar)
                        ElseIf sTSStep = "" AndAlso sTSUnit = "" Then
                            sHead = sHead & CStr(vChar)
                        ElseIf sTSUnit = "" Then
                            sTSUnit = CStr(vChar)
                        Else
                            sTSUnit = sTSUnit & CStr(vChar)
                        End If
                    Else
                        If sTSStep = "" Then
                            sTSStep = CStr(vChar)
                        Else
                            sTSStep = sTSStep & CStr(vChar)
                        End If
                    End If
                Catch ex As Exception
                    ' The flag becomes False on an error but the loop continues, so partial output
                    ' is kept.
                    StringToTSUnits = False
                End Try
            Next
        Catch ex As Exception
            StringToTSUnits = False
        End Try
    End Function

End Class
