' Provides helper routines for a hydrologic modelling extension that works with model tables,
' layer renderers, file paths and rasters in ArcGIS. CopyModelTables uses GetHMSInstallWorkspace
' to find the installed schema workspace and copies any model table missing from the editing
' workspace. setApLayerRenderer builds a layer-file path and passes it to setLayerRenderer, which
' relies on fileExist, dirExist and getFileName to locate the file. Most methods catch their own
' exceptions and return Nothing, False, an empty string or a caller-supplied default instead of
' raising, so callers must check the result.
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.CatalogUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoanalyst
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports System.Xml

Partial Public Class HMSFunctions
    Inherits ApFunctions

    ''' <summary>
    ''' Finds the row for featureID in the table whose key matches currentTableName, ignoring case,
    ''' and creates a new row if that table has none. The loop visits every entry, so if two keys
    ''' differ only by case, the last match wins. The result is Nothing if no key matches, if
    ''' FEATUREID is not found at an index above zero, or if any exception occurs.
    ''' </summary>
    Public Function ReturnRowFromModelTables(ByVal modelMethodTables As Hashtable, ByVal featureID As Long, ByVal currentTableName As String) As IRow
        Dim garnemexConfig As New HMSConfig
        Dim tblDictEnum As System.Collections.IDictionaryEnumerator
        Dim tblDict As ITable
        Dim queryFilter As IQueryFilter
        Dim modelRow As IRow
        Dim modelCursor As ICursor
        Dim newModelRow As IRow
        Try
            queryFilter = New QueryFilter
            ' The ID is concatenated unquoted into the clause, so FEATUREID is compared as a
            ' number; for example, featureID 42 gives "FEATUREID = 42".
            queryFilter.WhereClause = "FEATUREID = " & featureID
            tblDictEnum = modelMethodTables.GetEnumerator
            tblDictEnum.Reset()
            While tblDictEnum.MoveNext()
                tblDict = tblDictEnum.Value
                If StrComp(tblDictEnum.Key, currentTableName, CompareMethod.Text) = 0 Then
                    If tblDict.FindField("FEATUREID") > 0 Then
                        modelCursor = tblDict.Search(queryFilter, False)
                        ' Only the first matching row is used; any further rows with the same
                        ' FEATUREID are ignored.
                        modelRow = modelCursor.NextRow()
                        If modelRow Is Nothing Then
                            ' CreateRow adds a new row to the table itself, so the caller gets a
                            ' row that already exists in storage.
                            newModelRow = tblDict.CreateRow
                        Else
                            newModelRow = modelRow
                        End If
                        ' The cursor is released inside the loop so that each matched table frees
                        ' its COM cursor before the next entry is visited.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(modelCursor)
                        modelCursor = Nothing
                    End If

                End If

            End While
            ReturnRowFromModelTables = newModelRow
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Copies each model table named in modelMethodsNode from the installed schema workspace into
    ''' editWorkSpace, but only when the table is missing from editWorkSpace and present in the
    ''' schema. Returns 0 on success and 20003 if an error escapes the per-table handling.
    ''' </summary>
    Public Function CopyModelTables(ByVal app As ESRI.ArcGIS.Framework.IApplication, _
                                    ByVal modelMethodsNode As XmlNode, _
                                    ByVal editWorkSpace As ESRI.ArcGIS.Geodatabase.IWorkspace) As Long

        Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor
        Dim status As Boolean
        Try

            Dim fromHMSInstallationFWS As IFeatureWorkspace
            Dim hmsWorkspace As IWorkspace = GetHMSInstallWorkspace(app)
            fromHMSInstallationFWS = hmsWorkspace


            Dim apModelTablesColl As ApLayers
            Dim modelTable As ITable
            Dim apLayer As ApLayer
            Dim MouseCursor As ESRI.ArcGIS.Framework.IMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor

            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

            ' The geoprocessor's AddOutputsToMap setting is saved here and restored after the loop
            ' and again in Finally, so the setting survives both success and failure.
            status = gp.AddOutputsToMap
            gp.AddOutputsToMap = True
            ' attempt to open the model tables in the highlighted workspace of the ToC
            Dim toFWS As IFeatureWorkspace
            toFWS = editWorkSpace

            If Not modelMethodsNode Is Nothing Then
                ' The layer definitions are keyed by "TagName", and each definition's Name is used
                ' as the table name in both workspaces.
                apModelTablesColl = ApConfigWork.apProgMgr.GetApLayers(modelMethodsNode, "TagName")
                For Each apLayer In apModelTablesColl.Values
                    modelTable = OpenTable(toFWS, apLayer.Name)
                    If modelTable Is Nothing Then
                        modelTable = OpenTable(fromHMSInstallationFWS, apLayer.Name)
                        ' model table does not exist in project workspace - copy from HMS Installed mdb
                        If Not modelTable Is Nothing Then
                            app.StatusBar.Message(0) = "Copying model table " & apLayer.Name & " to project workspace..."
                            Dim args As IVariantArray
                            args = New ESRI.ArcGIS.esriSystem.VarArrayClass()
                            args.Add(modelTable)
                            ' The three arguments follow TableToTable_conversion's order: input
                            ' table, output location (the workspace path) and output table name.
                            args.Add(editWorkSpace.PathName)
                            args.Add(apLayer.Name)
                            ' A failed copy is logged and skipped, so the remaining tables are
                            ' still attempted and the method still returns 0.
                            Try
                                MouseCursor.SetCursor(2)
                                gp.Execute("TableToTable_conversion", args, Nothing)
                            Catch ex As Exception
                                ApConfigBasic.write2Log(ex.ToString())
                            End Try

                        End If

                    End If

                Next
            End If
            gp.AddOutputsToMap = status

            CopyModelTables = 0
        Catch ex As Exception
            ' just give the message to the end user.
            MsgBox(ex.Message, , "CopyModelModelTables")
            CopyModelTables = 20003
        Finally
            If gp IsNot Nothing Then gp.AddOutputsToMap = status
        End Try

    End Function

    '********************************************
    Public Shared Function GetRiverFieldsForSplitting() As ApFields
        ' Builds the five integer fields (DRAINID, FROM_NODE, TO_NODE, NEXTDOWNID and HYDROID)
        ' that a river feature class must have, each keyed by its TagName. If an exception occurs
        ' partway through, the fields added so far are returned.
        Dim rivFlds As ApFields
        Try
            '---------------------------------------------------------------------------------------------------------------
            rivFlds = New ApFields
            Dim fld As ApField
            fld = rivFlds.Create _
                ("DRAINID", _
                  ApField.ApFieldMustExist.mustExist, _
                  esriFieldType.esriFieldTypeInteger)
            rivFlds.Add(fld, fld.TagName)

            '---------------------------------------------------------------------------------------------------------------
            fld = rivFlds.Create _
                  ("FROM_NODE", _
                   ApField.ApFieldMustExist.mustExist, _
                   esriFieldType.esriFieldTypeInteger)
            rivFlds.Add(fld, fld.TagName)

            '---------------------------------------------------------------------------------------------------------------
            fld = rivFlds.Create _
                  ("TO_NODE", _
                   ApField.ApFieldMustExist.mustExist, _
                   esriFieldType.esriFieldTypeInteger)
            rivFlds.Add(fld, fld.TagName)

            '---------------------------------------------------------------------------------------------------------------
            fld = rivFlds.Create _
                  ("NEXTDOWNID", _
                   ApField.ApFieldMustExist.mustExist, _
                   esriFieldType.esriFieldTypeInteger)
            rivFlds.Add(fld, fld.TagName)

            '---------------------------------------------------------------------------------------------------------------
            fld = rivFlds.Create _
                  ("HYDROID", _
                   ApField.ApFieldMustExist.mustExist, _
                   esriFieldType.esriFieldTypeInteger)
            rivFlds.Add(fld, fld.TagName)

            '---------------------------------------------------------------------------------------------------------------
        Catch ex As Exception

        End Try
        Return rivFlds
    End Function
    '********************************************
    Public Function ReturnStandAloneTable(ByVal standAloneTableColl As IStandaloneTableCollection, ByVal tableName As String) As IStandaloneTable
        ' Scans the collection for a table whose name matches tableName, ignoring case. If several
        ' match, the last one is returned; if none match, the result is Nothing.
        Try
            Dim standAloneTable As IStandaloneTable
            Dim j As Integer
            For j = 0 To standAloneTableColl.StandaloneTableCount - 1
                Dim standAloneTable2 As IStandaloneTable = standAloneTableColl.StandaloneTable(j)
                If StrComp(tableName, standAloneTable2.Name, CompareMethod.Text) = 0 Then
                    standAloneTable = standAloneTable2
                End If
            Next
            Return standAloneTable
        Catch ex As Exception
            ReturnStandAloneTable = Nothing
        End Try
    End Function

    Public Function ReturnPath(ByVal path As String, ByVal title As String) As String
        ' Shows a modal folder picker titled with title and preset to path, then returns whatever
        ' location the form's text box holds afterwards. Returns "" on error or if the shared form
        ' reference was cleared while the dialog was open.
        Try
            ' Only one picker is kept in the shared holder, so any earlier form is closed before
            ' the new one replaces it.
            If Not HMSSelectDirectoryForms.SelectDirectoryForm Is Nothing Then
                HMSSelectDirectoryForms.SelectDirectoryForm.Close()
            End If
            Dim SelectDirectoryFormNew As New frmSelectDirectory
            HMSSelectDirectoryForms.SelectDirectoryForm = SelectDirectoryFormNew
            HMSSelectDirectoryForms.SelectDirectoryForm.lblLocation.Text = title
            If path <> "" Then
                Dim dirInfo As New DirectoryInfo(path)
                HMSSelectDirectoryForms.SelectDirectoryForm.fldrDlg.SelectedPath = path
                HMSSelectDirectoryForms.SelectDirectoryForm.txtLocation.Text = path
            End If
            HMSSelectDirectoryForms.SelectDirectoryForm.ShowDialog()
            If HMSSelectDirectoryForms.SelectDirectoryForm Is Nothing Then Return ""
            Return HMSSelectDirectoryForms.SelectDirectoryForm.txtLocation.Text
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function ReturnHMSUnit(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal basinHeaderTableName As String, ByVal unitFieldName As String) As String

        Dim unitValue As Object
        Dim modelRowUnit As IRow
        Dim modelCursorUnit As ICursor
        Dim tblDict As ITable
        Try
            ' Reads the unit from the first row of the basin header table only.
            tblDict = OpenTable(workspace, basinHeaderTableName)
            If tblDict Is Nothing = False Then
                modelCursorUnit = tblDict.Search(Nothing, False)
                modelRowUnit = modelCursorUnit.NextRow()
                If Not modelRowUnit Is Nothing Then
                    Dim fieldIdx As Integer = tblDict.FindField(unitFieldName)
                    If fieldIdx >= 0 Then
                        unitValue = modelRowUnit.Value(fieldIdx)
                    End If
                End If
            End If
            ' A missing table, an empty table, a missing field or a null value all leave unitValue
            ' as a non-string, so "English" is returned. If an exception is caught, the function
            ' returns Nothing instead.
            If TypeOf unitValue Is String Then
                Return CStr(unitValue)
            Else
                Return "English"
            End If

        Catch ex As Exception

        Finally
            ' The cursor is released in Finally so the COM object is freed even when reading the
            ' row fails.
            If modelCursorUnit IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(modelCursorUnit)
                modelCursorUnit = Nothing
            End If

        End Try
    End Function


    ''' <summary>
    ''' Resolves the layer file as AppPath plus "lyrfiles\" plus the tag name plus ".lyr"; for
    ''' example, AppPath "C:\App" and tag "River" give "C:\App\lyrfiles\River.lyr". Returns True
    ''' whenever building the path and the call raise no exception, whatever setLayerRenderer
    ''' reports.
    ''' </summary>
    Public Function setApLayerRenderer(ByVal apLayer As ApLayer, Optional ByVal layerFile As ESRI.ArcGIS.Catalog.IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean
        Try
            Dim lyrFile As String
            lyrFile = ApConfig.AppPath()
            lyrFile = IIf(Right(lyrFile, 1) = "\", lyrFile, lyrFile & "\")
            lyrFile &= "lyrfiles\"
            lyrFile &= apLayer.TagName & ".lyr"
            setLayerRenderer(apLayer.pLayer, lyrFile, layerFile, alternatePath)

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Works the same way as the ApLayer overload but takes the layer and tag name directly, for
    ''' layers not wrapped in an ApLayer.
    ''' </summary>
    Public Function setApLayerRenderer(ByVal pLayer As ESRI.ArcGIS.Carto.ILayer, ByVal tagName As String, Optional ByVal layerFile As ESRI.ArcGIS.Catalog.IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean
        Try
            Dim lyrFile As String
            lyrFile = ApConfig.AppPath()
            lyrFile = IIf(Right(lyrFile, 1) = "\", lyrFile, lyrFile & "\")
            lyrFile &= "lyrfiles\"
            lyrFile &= tagName & ".lyr"
            setLayerRenderer(pLayer, lyrFile, layerFile, alternatePath)

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Copies the renderer of a layer file onto pLayerIn. A supplied layerFile is used as given;
    ''' otherwise the full path is tried first, then a file of the same name in alternatePath. If no
    ''' file is found, nothing changes and the result is True.
    ''' </summary>
    Public Function setLayerRenderer(ByVal pLayerIn As ILayer, ByVal layerFileFullName As String, Optional ByVal layerFile As ESRI.ArcGIS.Catalog.IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean
        Dim fl As IGeoFeatureLayer
        Try
            Dim fileExist As Boolean
            If layerFile Is Nothing Then
                fileExist = Me.fileExist(layerFileFullName)
                ' Fallback example: if "C:\App\lyrfiles\River.lyr" is missing and alternatePath is
                ' "D:\Styles", the method looks for "D:\Styles\River.lyr" instead.
                If Not fileExist AndAlso dirExist(alternatePath) Then
                    alternatePath = IIf(Right(alternatePath, 1) = "\", alternatePath, alternatePath & "\")
                    Dim fileName As String = getFileName(layerFileFullName, "")
                    fileExist = Me.fileExist(alternatePath & fileName)
                    layerFileFullName = alternatePath & fileName
                End If
                If fileExist Then
                    layerFile = New ESRI.ArcGIS.Catalog.GxLayer
                    Dim gxFile As ESRI.ArcGIS.Catalog.IGxFile = layerFile
                    gxFile.Path = layerFileFullName
                End If
            End If
            If Not layerFile Is Nothing Then
                Try
                    If TypeOf (pLayerIn) Is ESRI.ArcGIS.Carto.FeatureLayer Then
                        Dim pGeoFLayer As IGeoFeatureLayer = pLayerIn
                        fl = layerFile.Layer
                        ' An invalid target layer leaves the Try block without changes, and the
                        ' method still returns True.
                        If Not pGeoFLayer.Valid Then Exit Try

                        Dim ren As IFeatureRenderer = fl.Renderer
                        If TypeOf (ren) Is UniqueValueRenderer Then
                            Dim renToSet As IUniqueValueRenderer = ren
                            Dim fieldCount As Integer = renToSet.FieldCount
                            If fieldCount > 0 Then
                                ' A unique-value renderer is copied only when the target feature
                                ' class has the renderer's last value field, so the symbol classes
                                ' are not bound to a field the layer lacks.
                                If pGeoFLayer.FeatureClass.FindField(renToSet.Field(fieldCount - 1)) >= 0 Then
                                    pGeoFLayer.Renderer = fl.Renderer
                                End If
                            End If
                        Else
                            pGeoFLayer.Renderer = fl.Renderer
                        End If

                    Else
                        ' Other layers take the renderer of the layer file's own layer.
                        fl = pLayerIn
                        ' This cast to IGeoFeatureLayer throws for layers that do not implement
                        ' it, and the inner Catch then returns False.
                        fl.Renderer = CType(layerFile.Layer, IGeoFeatureLayer).Renderer
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End If
            setLayerRenderer = True
        Catch ex As Exception
            setLayerRenderer = False
        End Try
    End Function

    ''' <summary>
    ''' Returns False both for a missing file and for a path that FileInfo rejects.
    ''' </summary>
    Public Function fileExist(ByVal fileName As String) As Boolean
        Try
            Dim fileInfo As New FileInfo(fileName)
            Return fileInfo.Exists
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the file name and puts the containing folder in filePath. If the FileInfo route
    ''' fails, including when getFileInfo returns Nothing, the name is split at the last backslash,
    ''' and filePath then keeps its trailing backslash. With no backslash in the name, the result is
    ''' Nothing.
    ''' </summary>
    Public Shared Function getFileName(ByVal fileName As String, ByRef filePath As String) As String
        Dim exist As Boolean
        Try
            Dim fileInfo As FileInfo = getFileInfo(fileName, exist)
            getFileName = fileInfo.Name
            filePath = fileInfo.DirectoryName
        Catch ex As Exception
            Dim pos As Integer = InStrRev(fileName, "\")
            If pos > 0 Then
                filePath = Left(fileName, pos)
                getFileName = Right(fileName, Len(fileName) - Len(filePath))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing with bExist False if the path cannot form a FileInfo.
    ''' </summary>
    Public Shared Function getFileInfo(ByVal fileName As String, ByRef bExist As Boolean) As FileInfo
        Try
            getFileInfo = New FileInfo(fileName)
            bExist = getFileInfo.Exists
        Catch ex As Exception
            bExist = False
        End Try

    End Function
    ''' <summary>
    ''' Returns False for a missing folder as well as for a path that DirectoryInfo rejects.
    ''' </summary>
    Public Function dirExist(ByVal sPath As String) As Boolean
        Try
            Dim dirInfo As New DirectoryInfo(sPath)
            If Not dirInfo.Exists Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' bExist reports whether the folder existed before the call. CreateDirectory then creates any
    ''' missing folders and returns the folder either way, or Nothing with bExist False on error.
    ''' </summary>
    Public Shared Function makeSureDirExist(ByVal sPath As String, ByRef bExist As Boolean) As DirectoryInfo
        Try
            Dim dirInfo As New DirectoryInfo(sPath)
            bExist = dirInfo.Exists
            Return Directory.CreateDirectory(sPath)
        Catch ex As Exception
            bExist = False
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns missingValue (-99 by default) whenever reading or converting the field value throws,
    ''' for example when a null cannot be converted to Integer.
    ''' </summary>
    Public Shared Function getIntValue(ByVal pUtils As ApFramework.ApUtilsGen, _
                                       ByVal pRow As ESRI.ArcGIS.Geodatabase.IRow, _
                                       ByVal fieldName As String, _
                                       Optional ByVal missingValue As Integer = -99) As Integer
        Try
            getIntValue = pUtils.GetValue(pRow, fieldName)
        Catch ex As Exception
            getIntValue = missingValue
        End Try
    End Function

    ''' <summary>
    ''' Follows the same rule as getIntValue, returning missingValue when reading or converting to
    ''' Long fails.
    ''' </summary>
    Public Shared Function getLongValue(ByVal pUtils As ApFramework.ApUtilsGen, _
                                        ByVal pRow As ESRI.ArcGIS.Geodatabase.IRow, _
                                        ByVal fieldName As String, _
                                        Optional ByVal missingValue As Long = -99) As Long
        Try
            getLongValue = pUtils.GetValue(pRow, fieldName)
        Catch ex As Exception
            getLongValue = missingValue
        End Try
    End Function

    ''' <summary>
    ''' Follows the same rule as getIntValue, returning missingValue as a Double when reading or
    ''' converting fails.
    ''' </summary>
    Public Shared Function getDoubleValue(ByVal pUtils As ApFramework.ApUtilsGen, _
                                       ByVal pRow As ESRI.ArcGIS.Geodatabase.IRow, _
                                       ByVal fieldName As String, _
                                       Optional ByVal missingValue As Double = -99) As Double
        Try
            Return pUtils.GetValue(pRow, fieldName)
        Catch ex As Exception
            Return CDbl(missingValue)
        End Try
    End Function
    ''' <summary>
    ''' Returns NodeType translated through the element-type field's coded value domain when the
    ''' field has one, and NodeType unchanged when it has none. Returns Nothing if the field is not
    ''' found at an index above zero, and "" on exception.
    ''' </summary>
    Public Shared Function getElemType(ByVal pFCPoint As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                       ByVal elemTypeFieldName As String, _
                                       ByVal NodeType As String, _
                                       ByVal mHmsFunctions As HMSFunctions) As String

        Dim pCodedValDom As ESRI.ArcGIS.Geodatabase.ICodedValueDomain
        Try
            Dim fieldIdx As Integer = pFCPoint.FindField(elemTypeFieldName)
            If fieldIdx > 0 Then
                pCodedValDom = pFCPoint.Fields.Field(fieldIdx).Domain
                If pCodedValDom Is Nothing = False Then
                    getElemType = mHmsFunctions.ReturnCodedValueDomainCode2(pCodedValDom, NodeType)
                Else
                    getElemType = NodeType
                End If
            End If
        Catch ex As Exception
            getElemType = ""
        End Try
    End Function
    ' Delete a field from the feature class
    Public Function DeleteField(ByVal intersectReprojFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal field As ESRI.ArcGIS.Geodatabase.IField)
        ' Any failure to delete the field is swallowed, so the caller gets no sign that it failed.
        Try
            intersectReprojFC.DeleteField(field)

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Places a point at longitude -96, latitude 23 in a NAD 1983 geographic system and projects it
    ''' into spatialReference. Returns Nothing if creating or projecting the point fails.
    ''' </summary>
    Public Function GetProjectedOriginPoint(ByVal spatialReference As ESRI.ArcGIS.Geometry.ISpatialReference) As ESRI.ArcGIS.Geometry.IPoint
        Try
            Dim WGS84Pt As ESRI.ArcGIS.Geometry.IPoint
            WGS84Pt = New ESRI.ArcGIS.Geometry.Point
            WGS84Pt.PutCoords(-96, 23)
            With WGS84Pt
                Dim spatialReferenceEnv As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironment
                Dim wgs84 As ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem = spatialReferenceEnv.CreateGeographicCoordinateSystem(ESRI.ArcGIS.Geometry.esriSRGeoCS3Type.esriSRGeoCS_NAD1983)
                With wgs84
                    ' The false origin (-180, -90) with 1,000,000 units per degree lets every
                    ' longitude and latitude be stored at that resolution before projecting.
                    .SetFalseOriginAndUnits(-180, -90, 1000000)
                End With
                .SpatialReference = wgs84
                .Project(spatialReference)
            End With
            GetProjectedOriginPoint = WGS84Pt
        Catch ex As Exception
            GetProjectedOriginPoint = Nothing
        End Try
    End Function

    Public Function GetHMSInstallWorkspace(ByVal app As ESRI.ArcGIS.Framework.IApplication) As ESRI.ArcGIS.Geodatabase.IWorkspace
        Try
            ' Prefers the schema workspace registered under the configuration node and falls back
            ' to GeoHMSSchema.mdb in the application path. Returns Nothing if both fail or an
            ' exception occurs.
            Dim hmsWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = ApConfigWork.apProgMgr.GetSchemaWorkspace(HMSConfig.HMSConfigNodeName)
            If hmsWorkspace Is Nothing Then hmsWorkspace = ApConfigWork.apProgMgr.pUtils.OpenAccessWorkSpace(ApConfig.AppPath() & "GeoHMSSchema.mdb", 0)
            Return hmsWorkspace
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

    Public Function ReAssignSelectionSet(ByVal map As ESRI.ArcGIS.Carto.IMap, _
                                         ByVal featureLayer As ESRI.ArcGIS.Carto.IFeatureLayer, _
                                         ByVal selectionset As ESRI.ArcGIS.Geodatabase.ISelectionSet) As Boolean
        ' Restores the layer's selection to the given set and raises the map's SelectionChanged
        ' event so that views tracking the selection update. Errors are swallowed.
        Try
            ' Set the active selection set of the subject layer back to the selected rivers
            Dim pFeaSel As ESRI.ArcGIS.Carto.IFeatureSelection
            pFeaSel = featureLayer
            pFeaSel.SelectionSet = selectionset

            ' Fire the selection changed event on the map
            Dim pSelEvents As ESRI.ArcGIS.Carto.ISelectionEvents
            pSelEvents = map
            pSelEvents.SelectionChanged()
        Catch ex As Exception

        End Try
    End Function

    '--------------------------------------------------------------------------
    '
    ' This method refreshes the Table window of the selected table or layer or graphic.
    '
    Public Function RefreshTableWindows(ByVal app As ESRI.ArcGIS.Framework.IApplication, ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable)

        ' Collect the list opened windows
        Dim pAppWindows As IApplicationWindows
        ' The application object is used through IApplicationWindows to reach the list of open
        ' data windows.
        pAppWindows = app
        Dim pWindow As IDataWindow
        Dim pSet As ISet
        pSet = pAppWindows.DataWindows
        pSet.Reset()
        pWindow = pSet.Next

        ' check so that the modified new created field is applied to the attribute table.
        While Not pWindow Is Nothing
            ' Only table windows have a cache to reload; other data windows are skipped. There is
            ' no error handling here, so any failure reaches the caller.
            If TypeOf pWindow Is ITableWindow Then
                Dim pTableWindow As ITableWindow = pWindow
                pTableWindow.TableControl.RemoveAndReloadCache()
            End If
            pWindow = pSet.Next
        End While

        Dim pTableView As ITableView
        ' A new table view bound to pTable has its cache reloaded, its edits applied and itself
        ' redrawn.
        pTableView = New TableView
        pTableView.Table = pTable
        Dim retWindow As ITableControl = pTableView

        ' Refresh the table window to get the modifications
        retWindow.RemoveAndReloadCache()
        retWindow.EditChanged()
        retWindow.Redraw()

    End Function

    ''' <summary>
    ''' Rasterises geometry by writing it into a temporary shapefile at path as one feature with ID
    ''' 1, converting it to a GRID in the temporary raster workspace with the given cell size, and
    ''' returning the default raster. The cells covered by the geometry take the value 1. On
    ''' failure, exMessage gets the exception text and the result is Nothing.
    ''' </summary>
    Public Shared Function ConvertGeometryToGrid(ByVal path As String, ByVal geometry As IGeometry, ByVal cellsize As Double, ByRef exMessage As String) As IRaster
        Try
            ' A unique temporary name for the shapefile.
            Dim shapefileName As String = RasterHelper.GetTempBaseName()

            'create a temporary shapefile and insert the subbasin feature
            Dim sbToDeleteFC As IFeatureClass = CreateShapefile(path, shapefileName, geometry)
            Dim sbToDeleteDS As IDataset = sbToDeleteFC
            Dim tempWS As IWorkspace = sbToDeleteDS.Workspace
            Dim outputWS As IWorkspace = ApConfigWork.apProgMgr.pUtils.OpenRasterWorkspace(RasterHelper.GetTempRasterWorkspace(""))

            Dim sbTempFeat As IFeature = sbToDeleteFC.CreateFeature()
            sbTempFeat.Shape = geometry
            Dim idxField As Long = sbToDeleteFC.FindField("ID")
            ' The ID value is the one the descriptor below uses as the raster value, so covered
            ' cells become 1.
            sbTempFeat.Value(idxField) = 1
            sbTempFeat.Store()

            'create feature class descriptor layer required by geoanalyst
            Dim fcDescriptor As IFeatureClassDescriptor = New FeatureClassDescriptor
            fcDescriptor.Create(sbToDeleteFC, Nothing, "ID")

            'convert the subbasin to grid
            Dim fcToGridConversionOp As IConversionOp = New RasterConversionOp
            Dim rasterEnv As IRasterAnalysisEnvironment = fcToGridConversionOp
            ' cellsize is in the units of the output space; for example, 30 gives 30-by-30 cells.
            rasterEnv.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, cellsize)
            ' A second temporary name is drawn for the grid, so it does not share a name with the
            ' shapefile.
            shapefileName = RasterHelper.GetTempBaseName()
            Dim tempGridDS As IRasterDataset = fcToGridConversionOp.ToRasterDataset(fcDescriptor, "GRID", outputWS, shapefileName)
            Dim tempDefaultRaster As IGeoDataset = tempGridDS.CreateDefaultRaster()

            ' The temporary shapefile is deleted only after the raster exists and only if the
            ' dataset allows it; on the exception path it is not deleted.
            If sbToDeleteDS.CanDelete Then sbToDeleteDS.Delete()

            Return tempDefaultRaster
        Catch ex As Exception
            exMessage = ex.ToString
            Return Nothing
        Finally
        End Try
    End Function
End Class
