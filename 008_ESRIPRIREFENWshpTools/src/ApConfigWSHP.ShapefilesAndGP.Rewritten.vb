' Creates shapefiles and inserts features into them through ArcObjects. It also runs the Create
' Feature Class geoprocessing tool and turns its result messages into text. It parses
' pipe-delimited "name=value" command strings into a dCollection and joins messages with HTML line
' breaks. CreateFeatureClassGP depends on ReturnGeometryTypeString for the tool's geometry keyword
' and on ReturnGPMessages for failure text. The shapefile helpers are meant to be called in order:
' CreateNewShapefile produces the feature class, and InsertFeat then adds one shape at a time to
' it.
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class ApConfigWSHP
    Inherits ApConfig

    ''' <summary>
    ''' Returns the feature class named sShapefileName inside the folder sWorkspaceName. With
    ''' bOverwrite True, an existing one is deleted and recreated from pFields; otherwise the
    ''' existing one is returned untouched.
    ''' </summary>
    Public Shared Function CreateNewShapefile(ByRef sWorkspaceName As String, ByRef sShapefileName As String, ByRef pFields As IFields, Optional ByRef bOverwrite As Boolean = True) As IFeatureClass
        On Error GoTo ErrHandler

        Dim sGeometryFieldName As String

        If Not pFields Is Nothing Then
            ' If pFields holds several geometry fields, the last one found becomes the shape
            ' field.
            For I As Integer = 1 To pFields.FieldCount
                If pFields.Field(I - 1).Type = esriFieldType.esriFieldTypeGeometry Then
                    sGeometryFieldName = pFields.Field(I - 1).Name
                End If
            Next
        Else
            Err.Description = "No fields found"
            Err.Number = 1319
            ' Because On Error is active, this Raise jumps to ErrHandler, which raises the same
            ' number again to the caller.
            Err.Raise(Err.Number, , Err.Description)
            Exit Function
        End If

        If sGeometryFieldName = "" Then
            Err.Description = "No shape field found"
            Err.Number = 1320
            Err.Raise(Err.Number, , Err.Description)
            Exit Function
        End If
        Dim pWorkspaceFactory As IWorkspaceFactory

        pWorkspaceFactory = New ShapefileWorkspaceFactory

        Dim pWorkspace As IFeatureWorkspace
        ' The folder itself is the shapefile workspace; each shapefile in it is listed as a
        ' feature class dataset.
        pWorkspace = CType(pWorkspaceFactory.OpenFromFile(sWorkspaceName, 0), IFeatureWorkspace)

        Dim pFWorkspace As IWorkspace = CType(pWorkspace, IWorkspace)
        Dim pEnumDataset As IEnumDataset
        pEnumDataset = pFWorkspace.Datasets(esriDatasetType.esriDTFeatureClass)
        Dim pDataset As IDataset
        pDataset = pEnumDataset.Next()
        Dim pFeatureClass As IFeatureClass
        While Not pDataset Is Nothing
            ' Only an exact match on the dataset name counts as the same shapefile.
            If pDataset.Name = sShapefileName Then
                If bOverwrite = True Then
                    pDataset.Delete()
                Else
                    pFeatureClass = CType(pDataset, IFeatureClass)
                    Return pFeatureClass
                End If
            End If
            pDataset = pEnumDataset.Next()
        End While

        ' No class or extension CLSIDs are given, so a plain simple feature class is created with
        ' the geometry field found above.
        pFeatureClass = pWorkspace.CreateFeatureClass(sShapefileName, pFields, Nothing, Nothing, esriFeatureType.esriFTSimple, sGeometryFieldName, "")
        CreateNewShapefile = pFeatureClass
        Exit Function
ErrHandler:
        ' Only this error code is absorbed: the name is written to the console and the function
        ' returns Nothing. Every other error goes back to the caller.
        If Err.Number = eErrorCodes.FileGDBError Then
            Console.WriteLine(sShapefileName + " exists in the folder!")
        Else
            Err.Raise(Err.Number, , Err.Description)
        End If

    End Function
    Public Shared Function InsertFeat(ByRef pFClass As IFeatureClass, ByRef pShape As IGeometry) As IFeature

        Dim pFCursor As IFeatureCursor
        ' Passing True asks for a buffered insert cursor, so the Flush below is what commits the
        ' row.
        pFCursor = pFClass.Insert(True)
        Dim pFeatureBuffer As IFeatureBuffer
        pFeatureBuffer = pFClass.CreateFeatureBuffer()
        Dim p As Object
        With pFeatureBuffer
            .Shape = pShape
        End With
        p = pFCursor.InsertFeature(pFeatureBuffer)
        pFCursor.Flush()
        ' InsertFeature returns the new object ID, which is used to read the stored feature back
        ' so the caller gets a live IFeature.
        InsertFeat = pFClass.GetFeature(CType(p, Integer))
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
        pFCursor = Nothing
        pFeatureBuffer = Nothing
    End Function

    ''' <summary>
    ''' Splits sCommands on "|" into rows and each row on "=". Only rows giving exactly two parts
    ''' are stored, as value keyed by name. For "cmd=Buffer|dist=10", CmdName becomes "Buffer" and 2
    ''' is returned.
    ''' </summary>
    Public Shared Function ParseCommands(ByVal sCommands As String, ByRef CmdName As String, ByRef dCommands As dCollection) As Short
        Dim sCommandParts() As String
        Dim sCommandString() As String
        Dim sName As String
        Dim sValue As String
        Dim nParts As Short
        Dim n As Short
        Dim nRows As Short
        Dim sCmdRow As String
        On Error GoTo ErrHandler
        dCommands = New dCollection
        nRows = CType(ApConfigBasic.StringParser(sCommands, "|", sCommandString), Short)
        If nRows > 0 Then
            For n = 0 To nRows - 1
                sCmdRow = sCommandString(n)
                nParts = CType(ApConfigBasic.StringParser(sCmdRow, "=", sCommandParts), Short)
                If nParts = 2 Then
                    sName = sCommandParts(0)
                    sValue = sCommandParts(1)
                    ' CmdName is set only when the first row is a valid pair; otherwise it keeps
                    ' the caller's value.
                    If n = 0 Then CmdName = sValue
                    dCommands.Add(sValue, sName)
                End If
            Next
        End If
        ParseCommands = CType(dCommands.Count, Short)
        Exit Function
' On any error the function ends here without setting a result, so it returns 0.
ErrHandler:

    End Function

    ''' <summary>
    ''' Works like ParseCommands, but a row containing "&lt;?xml" is stored under the key "xml"
    ''' instead of being split on "=". Such a row never sets CmdName, and its XML cannot contain
    ''' "|".
    ''' </summary>
    Public Shared Function ParseCommandsWithXML(ByVal sCommands As String, ByRef CmdName As String, ByRef dCommands As dCollection) As Short
        Dim sCommandParts() As String
        Dim sCommandString() As String
        Dim sName As String
        Dim sValue As String
        Dim nParts As Short
        Dim n As Short
        Dim nRows As Short
        Dim sCmdRow As String
        On Error GoTo ErrHandler
        dCommands = New dCollection
        nRows = CType(ApConfigBasic.StringParser(sCommands, "|", sCommandString), Short)
        If nRows > 0 Then
            For n = 0 To nRows - 1
                sCmdRow = sCommandString(n)

                If InStr(sCmdRow, "<?xml") > 0 Then
                    sName = "xml"
                    ' Drops the first four characters of the row, so a row such as "xml=<?xml ..."
                    ' is stored as "<?xml ...".
                    sValue = Right(sCmdRow, Len(sCmdRow) - 4)
                    dCommands.Add(sValue, sName)
                Else
                    nParts = CType(ApConfigBasic.StringParser(sCmdRow, "=", sCommandParts), Short)
                    If nParts = 2 Then
                        sName = sCommandParts(0)
                        sValue = sCommandParts(1)
                        If n = 0 Then CmdName = sValue
                        dCommands.Add(sValue, sName)
                    End If
                End If
            Next
        End If
        ParseCommandsWithXML = CType(dCommands.Count, Short)
        Exit Function
ErrHandler:

    End Function


    Public Shared Sub AppendMsg(ByRef strMsgOrg As String, ByVal NewMsg As String)
        ' Each call adds an HTML break before the new text, so starting from an empty string the
        ' result begins with "<BR>".
        strMsgOrg = strMsgOrg & "<BR>" & NewMsg
    End Sub

    ''' <summary>
    ''' Create Feature Class through font end geoprocessing task for Pro
    ''' </summary>
    Public Shared Function CreateFeatureClassGP(ByVal path As String, ByVal layerName As String, ByVal geomType As ESRI.ArcGIS.Geometry.esriGeometryType, ByRef exMessage As String, Optional ByVal templateName As String = "", Optional hasZ As String = "", Optional hasM As String = "", Optional spatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing, Optional addtoMap As Boolean = False) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim gpUtils As New GPUtilities
        Try
            Dim syntaxGeom As String = ReturnGeometryTypeString(geomType, exMessage)
            ' Parameters follow the Create Feature Class tool's order: output path, name, geometry
            ' type, template, has M, has Z, spatial reference.
            Dim gpParams As IVariantArray = New VarArray
            gpParams.Add(path)
            gpParams.Add(layerName)
            gpParams.Add(syntaxGeom)
            gpParams.Add(templateName)
            gpParams.Add(hasM)
            gpParams.Add(hasZ)
            gpParams.Add(spatialRef)
            Dim gp As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' The processor's setting is saved so it can be put back after this run.
            Dim orgVal As Boolean = gp.AddOutputsToMap
            gp.AddOutputsToMap = addtoMap
            Dim gpResult As IGeoProcessorResult = gp.Execute("CreateFeatureClass_management", gpParams, Nothing)
            ' A maximum severity of 2 means the tool reported an error; 0 and 1 are informational
            ' and warning messages.
            If gpResult.MaxSeverity < 2 Then
                exMessage = "" 'success
                ' The feature class is opened from path and layerName only when the tool succeeded.
                CreateFeatureClassGP = gpUtils.OpenFeatureClassFromString(path & "\" & layerName)
            Else
                exMessage = ApConfigWSHP.ReturnGPMessages(gpResult)
                CreateFeatureClassGP = Nothing
            End If
            gp.AddOutputsToMap = orgVal
        Catch ex As Exception
            exMessage = ex.ToString
            CreateFeatureClassGP = Nothing
        End Try
    End Function
    ''' <summary>
    ''' return the gp tool runing messages
    ''' </summary>
    Public Shared Function ReturnGPMessages(ByVal gpResult As IGeoProcessorResult) As String
        For i As Long = 0 To gpResult.MessageCount - 1
            ' Each message is preceded by a CR/LF, so the text starts with a line break.
            ReturnGPMessages = ReturnGPMessages & vbCrLf & gpResult.GetMessage(i)
        Next
    End Function
    ''' <summary>
    ''' convert geometry type as string
    ''' </summary>
    Public Shared Function ReturnGeometryTypeString(ByVal geometryType As esriGeometryType, ByRef exMessage As String) As String
        ' Geometry types not handled below, such as lines or multipatches, fall back to "POLYGON".
        Dim geometryString As String = "POLYGON"
        Try
            Select Case (geometryType)
                Case esriGeometryType.esriGeometryPoint
                    geometryString = K_POINT
                Case esriGeometryType.esriGeometryMultipoint
                    geometryString = "MULTIPOINT"
                Case esriGeometryType.esriGeometryPolyline
                    geometryString = "POLYLINE"
                Case esriGeometryType.esriGeometryPolygon
                    geometryString = "POLYGON"
            End Select
            ReturnGeometryTypeString = geometryString
        Catch ex As Exception
            exMessage = ex.Message & "," & ex.StackTrace
            Return ""
        Finally
        End Try
    End Function

End Class
