' Shared helpers for ApConfigGP run geoprocessing tools that create feature classes and raster
' catalogs, update ApLayers from geoprocessing values, copy files between folders, and rewrite an
' XML control file for export. The geoprocessing helpers build a positional parameter array and
' call Execute. They use ReturnGPMessages to turn errors into text, then open the new dataset by
' joining the target path and the name. UpdateExportControlConfig loads the input control file and
' resolves each ELEMENT's data source. It gives every distinct source a WorkspaceN id, with
' ReturnHashKeyForValue finding repeats, and removes elements whose source stays unknown.
' CreateWorkspaceNode then inserts one node per id under ROOT before the file is written out.
' Errors and warnings go back to callers through ByRef message strings instead of exceptions.
Imports System.IO
Imports System.Xml

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI

Partial Public Class ApConfigGP
    Inherits ApConfig

#Region " Shared Functions "

#Region "GP"

    ''' <summary>
    ''' Purpose: Creates template to a feature class.
    ''' </summary>
    ''' <param name="path">Path where the featureClass layer is created</param>
    ''' <param name="layerName">Name of the layer being created</param>
    ''' <param name="geomType">Geometry Type</param>
    ''' <param name="exMessage">Exceptions, if any</param>
    ''' <param name="templateName">Name of another feature class to be used as a template to define the new feature class (Optional)</param>
    ''' <param name="hasM">Indicates whether the new class will allow m values (DISABLED, ENABLED, or SAME as the template) (Optional)</param>
    ''' <param name="hasZ">Indicates whether the new class will contain z values (DISABLED, ENABLED, or SAME as the template) (Optional)</param>
    ''' <param name="spatialRef">Spatial reference system of the new feature class (Optional)</param>
    ''' <returns>Returns the feature class or stand alone table</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateFeatureClassGP(ByVal path As String, ByVal layerName As String, ByVal geomType As ESRI.ArcGIS.Geometry.esriGeometryType, ByRef exMessage As String, Optional ByVal templateName As String = "", Optional ByVal hasZ As String = "", Optional ByVal hasM As String = "", Optional ByVal spatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing, Optional addtoMap As Boolean = False) As ESRI.ArcGIS.Geodatabase.IFeatureClass

        ' pGpUtil opens the feature class after the tool has run. pGP starts as Nothing so the
        ' Finally block can tell whether a geoprocessor was ever built.
        Dim pGpUtil As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
        Dim pGP As ESRI.ArcGIS.Geoprocessing.GeoProcessor = Nothing
        ' Holds the geoprocessor's own AddOutputsToMap setting so the Finally block can put it
        ' back after this call changes it.
        Dim previousAddToMap As Boolean
        Try
            ' Geometry types outside point, multipoint, polyline and polygon fall back to
            ' "POLYGON". For example, a multipatch type produces a polygon feature class.
            Dim geomTypeStr As String = ReturnGeometryTypeString(geomType, exMessage)

            Dim paramsArr As ESRI.ArcGIS.esriSystem.IVariantArray = New ESRI.ArcGIS.esriSystem.VarArrayClass

            'CreateFeatureClass (out_path, out_name, geom_type, template, has_m, has_z, spatial_reference, config_keyword, spatial_grid_1, spatial_grid_2, spatial_grid_3)
            'Inputs minimum : path and layer name to create. 
            'Assume Template is none and has_m and has_z is disabled and configKeyword is false and no spatial grids.

            paramsArr.Add(path)
            ' The tool reads its parameters by position, so the order must stay out_path,
            ' out_name, geom_type, template, has_m, has_z, spatial_reference. Empty strings let
            ' the tool use its defaults.
            paramsArr.Add(layerName)
            paramsArr.Add(geomTypeStr)
            paramsArr.Add(templateName)
            ' hasM goes in before hasZ, which is the reverse of the argument order in the
            ' signature. Swapping these two lines would swap the M and Z settings.
            paramsArr.Add(hasM)
            paramsArr.Add(hasZ)
            paramsArr.Add(spatialRef)
            ' A new geoprocessor is made on every call, so the AddOutputsToMap change below
            ' affects only this run.
            pGP = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
            previousAddToMap = DirectCast(pGP, ESRI.ArcGIS.Geoprocessing.IGeoProcessor).AddOutputsToMap
            ' Sets whether the created class is added to the current map. Callers get False unless
            ' they pass addtoMap.
            DirectCast(pGP, ESRI.ArcGIS.Geoprocessing.IGeoProcessor).AddOutputsToMap = addtoMap
            Dim pGeoProcessorRes As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult = DirectCast(pGP, ESRI.ArcGIS.Geoprocessing.IGeoProcessor).Execute("CreateFeatureClass_management", paramsArr, Nothing)
            ' Severity 0 marks information and 1 marks warnings, so a run with warnings only still
            ' leaves exMessage empty. Severity 2 means errors.
            If pGeoProcessorRes.MaxSeverity < 2 Then
                exMessage = ""
            Else
                ' Tool errors are recorded, but the method still goes on to try to open the class
                ' below.
                exMessage = ReturnGPMessages(pGeoProcessorRes)
            End If
            Try
                ' Opens the class at path and name joined by a backslash. For example,
                ' "C:\d\x.gdb" and "Roads" give "C:\d\x.gdb\Roads". If the open throws, the inner
                ' Catch replaces any tool messages with the open failure and returns Nothing.
                Return pGpUtil.OpenFeatureClassFromString(path & "\" & layerName)

            Catch ex As Exception
                exMessage = ex.Message & " Could not open layer " & path & "\" & layerName & "."
                Return Nothing
            End Try


        Catch ex As Exception
            ' The outer Catch keeps the full exception text with its stack trace, not just the
            ' message.
            exMessage = ex.ToString()
            Return Nothing
        Finally
            ' The restore runs only when the geoprocessor was built. A failure before that point
            ' leaves nothing to restore.
            If Not pGP Is Nothing Then
                DirectCast(pGP, ESRI.ArcGIS.Geoprocessing.IGeoProcessor).AddOutputsToMap = previousAddToMap
            End If
        End Try
    End Function

    ''' <summary>
    ''' Purpose: Creates a raster catalog/ composite raster dataset.
    ''' </summary>
    ''' <param name="apLayer">ApLayer to be used to create the raster catalog.</param>
    ''' <param name="exMessage">Exceptions, if any</param>
    ''' <returns>IDataset</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateRasterCatalogGP(ByVal apLayer As ApLayer, ByRef exMessage As String) As ESRI.ArcGIS.Geodatabase.IDataset
        ' Passes only the target location and the layer name, so all other CreateRasterCatalog
        ' parameters keep the tool defaults.
        Try

            Dim pGpUtil As ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            'CreateRasterCatalog_management
            Dim paramsArr As ESRI.ArcGIS.esriSystem.IVariantArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            paramsArr.Add(apLayer.TargetLocation)
            paramsArr.Add(apLayer.Name)
            Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor

            'Define new GeoProcessor.
            pGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()

            ' The result holds the highest message severity, which decides below whether exMessage
            ' is cleared or filled.
            Dim pGeoProcessorRes As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult = DirectCast(pGeoProcessor, ESRI.ArcGIS.Geoprocessing.IGeoProcessor).Execute("CreateRasterCatalog_management", paramsArr, Nothing)
            ' The same severity rule as CreateFeatureClassGP applies: warnings alone count as
            ' success.
            If pGeoProcessorRes.MaxSeverity < 2 Then
                exMessage = ""
            Else
                ' Error messages are kept, but the dataset is still opened below whatever the
                ' severity was.
                exMessage = ReturnGPMessages(pGeoProcessorRes)
            End If
            ' Opens the catalog at TargetLocation and Name joined by a backslash. If the tool
            ' failed, this open is likely to throw and land in the Catch.
            Return pGpUtil.OpenDatasetFromLocation(apLayer.TargetLocation & "\" & apLayer.Name)


        Catch ex As Exception
            ' No Return follows, so on an exception the function gives back Nothing, the default
            ' value of a VB function.
            exMessage = ex.ToString()
        End Try

    End Function

    ''' <summary>
    ''' Maps a geometry enum to the keyword the CreateFeatureClass tool expects. typestring starts
    ''' as "POLYGON", so any unmatched type also yields "POLYGON". The Catch returns an empty string
    ''' along with the message and stack trace.
    ''' </summary>
    Public Shared Function ReturnGeometryTypeString(ByVal geometryType As ESRI.ArcGIS.Geometry.esriGeometryType, ByRef exceptionMessage As String) As String
        Try
            Dim typestring As String = "POLYGON"
            Select Case geometryType
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                    typestring = "POINT"
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint
                    typestring = "MULTIPOINT"
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                    typestring = "POLYLINE"
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                    typestring = "POLYGON"
            End Select
            Return typestring
        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Joins every message of a geoprocessing result, placing a line break before each one.
    ''' Messages "A" and "B" become CrLf+"A"+CrLf+"B", so the text always starts with a line break.
    ''' With zero messages the unassigned string comes back as Nothing.
    ''' </summary>
    Public Shared Function ReturnGPMessages(ByVal gpResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult) As String
        Dim returnMessage As String
        Dim index As Long
        ' Message indexes run from 0 to MessageCount-1. Index is a Long, and GetMessage takes it
        ' as its position.
        For index = 0 To gpResult.MessageCount - 1
            returnMessage = returnMessage + vbCrLf + gpResult.GetMessage(index)
        Next
        Return returnMessage
    End Function

#End Region

#Region "Map Layers"
    ''' <summary>
    ''' Updates each layer of the ApLayers object with the values of the geoprocessing parameters.
    ''' </summary>
    ''' <param name="apProgMgr">Existing instance of ApProgWorkMgr.</param>
    ''' <param name="configNodeName">Configuration node name to be used.</param>
    ''' <param name="mapElementName">Map element under the configuration node.</param>
    ''' <param name="apLayers">Existing instance of ApLayers to be searched.</param>
    ''' <param name="gpValues">Hashtable of values to be updated on the apLayers instance.</param>
    ''' <param name="exMessage">Ouput Parameter. Exceptions, if any.</param>
    ''' <param name="exWarning">Optional Parameter. Warning.</param>
    ''' <returns>ApLayers</returns>
    ''' <remarks>ApLayers passed in will now have updated Data location(s) and exist variable(s).</remarks>
    Public Shared Function GetApLayersByGPValueCollection(ByRef apProgMgr As ApProgworkMgr, ByVal configNodeName As String, ByVal mapElementName As String, ByRef apLayers As ApLayers, ByVal gpValues As System.Collections.Hashtable, ByRef exMessage As String, Optional ByRef spRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing, Optional ByRef exWarning As String = "", Optional bCleanupFC As Boolean = False) As ApLayers
        ' Walks every layer in apLayers and updates it from its geoprocessing value. Each layer is
        ' then added to a new ApLayers keyed by TagName. The layer objects are shared with
        ' apLayers, so the caller's collection sees the same updates.
        Try
            Dim selectedApLayers As New ApLayers
            For Each currentLayer In apLayers.Values
                ' The Hashtable is keyed by TagName. A layer with no entry gets Nothing, and the
                ' update methods receive that Nothing unchanged.
                Dim gpValue As ESRI.ArcGIS.Geodatabase.IGPValue = gpValues(currentLayer.TagName)
                Dim tmpMessage As String = ""
                'append exceptions if any 
                If currentLayer.ForInput Then
                    UpdateInputApLayerWithData(apProgMgr, configNodeName, mapElementName, gpValue, currentLayer, tmpMessage, exWarning)

                Else 'get full path, in case just file name is defined
                    UpdateOutputApLayerWithData(apProgMgr, configNodeName, mapElementName, gpValue, currentLayer, tmpMessage, spRef, bCleanupFC)
                End If
                ' Each layer's message is appended after a line break. Messages from several
                ' layers pile up in exMessage, and any text the caller already passed in is kept.
                If tmpMessage <> "" Then
                    If exMessage <> "" Then
                        exMessage = exMessage & vbCrLf & tmpMessage
                    Else
                        exMessage = tmpMessage
                    End If
                End If
                ' Every layer is added to the result, including layers whose update reported a
                ' message.
                selectedApLayers.Add(currentLayer, currentLayer.TagName)
            Next
            Return selectedApLayers
        Catch ex As Exception
            ' Any exception throws away the partial result and replaces all collected messages
            ' with the exception text.
            exMessage = ex.ToString()
            Return Nothing
        End Try
    End Function


#End Region
#Region "Shape files"
    ''' <summary>
    ''' Copies all the files in the source directory to a target directory.
    ''' </summary>
    ''' <param name="fromPath">Path to files being copied from.</param>
    ''' <param name="toPath">Path to files being copied to.</param>
    ''' <returns>Boolean value indicating whether the copy succeeded.</returns>
    ''' <remarks></remarks>
    Public Shared Function CopyDirectoryFiles(ByVal fromPath As String, ByVal toPath As String) As Boolean
        ' Copies the files of fromPath and of its first-level subdirectories into toPath. Deeper
        ' levels are not copied.
        Try
            Dim fromDir As New DirectoryInfo(fromPath)
            Dim toDir As New DirectoryInfo(toPath)

            ' If either directory is missing, nothing is copied and the method still returns True.
            If fromDir.Exists AndAlso toDir.Exists Then
                For Each objFileInfo In fromDir.GetFiles()
                    'for each file create new file in output directory.
                    Dim newFileInfo As New FileInfo(toDir.FullName & "\" & objFileInfo.Name)
                    ' FileInfo.CopyTo without the overwrite flag throws when the target exists, so
                    ' an existing file is deleted first.
                    If newFileInfo.Exists Then
                        newFileInfo.Delete()
                    End If
                    objFileInfo.CopyTo(newFileInfo.FullName)
                Next
                ' For each subdirectory, a folder of the same name is created under toPath. Only
                ' its files are copied, not its own subfolders.
                For Each objDirInfo In fromDir.GetDirectories()
                    'for each directory create a new directory.
                    'then copy the files in the new directory.
                    toDir.CreateSubdirectory(objDirInfo.Name)
                    ' The target path repeats the subdirectory name, so "src\a\f.txt" is copied to
                    ' "dst\a\f.txt".
                    For Each objFileInfo In objDirInfo.GetFiles()
                        'for each file create new file in output directory.
                        Dim newFileInfo As New FileInfo(toDir.FullName & "\" & objDirInfo.Name & "\" & objFileInfo.Name)
                        If newFileInfo.Exists Then
                            newFileInfo.Delete()
                        End If
                        objFileInfo.CopyTo(newFileInfo.FullName)
                    Next
                Next
            End If
            Return True
        Catch ex As Exception
            ' Any IO failure returns False. Files copied before the failure stay in place.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the .rai files in the source directory to a target directory.
    ''' </summary>
    ''' <param name="fromPath">Path to files being copied from.</param>
    ''' <param name="toPath">Path to files being copied to.</param>
    ''' <returns>Boolean value indicating whether the copy succeeded.</returns>
    ''' <remarks></remarks>
    Public Shared Function CopyFiles(ByVal fromPath As String, ByVal toPath As String, ByVal fileExtension As String) As Boolean
        ' Copies from fromPath into toPath only the files whose extension is ".rai". As in
        ' CopyDirectoryFiles, missing directories still give True.
        Try
            Dim newFileInfo As FileInfo
            Dim fromDir As New DirectoryInfo(fromPath)
            Dim toDir As New DirectoryInfo(toPath)
            If fromDir.Exists AndAlso toDir.Exists Then
                For Each objFileInfo In fromDir.GetFiles()
                    ' The extension test ignores case, so "x.RAI" and "x.rai" are both copied.
                    ' Files with other extensions are skipped.
                    If StrComp(objFileInfo.Extension, ".rai", CompareMethod.Text) = 0 Then
                        'for each file create new file in output directory.
                        newFileInfo = New FileInfo(toDir.FullName & "\" & objFileInfo.Name)
                        ' An existing target is deleted first because CopyTo without overwrite
                        ' would throw.
                        If newFileInfo.Exists Then
                            newFileInfo.Delete()
                        End If
                        objFileInfo.CopyTo(newFileInfo.FullName)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            ' A failure partway through leaves the files copied so far and returns False.
            Return False
        End Try
    End Function

#End Region

#Region "Methods for exporting agreed-upon XML control file (and their related XLS/XSD)"

    ''' <summary>
    ''' Rewrites inInControlFile into outControlFile. Each ELEMENT with Identity and DatasetName
    ''' attributes gets a resolved dataset name and a DataLocation workspace id. Elements with no
    ''' resolvable source are removed, and WORKSPACE nodes are added. It returns False when no
    ''' workspace could be resolved or a step fails. Warnings are gathered in exMessageBuff and
    ''' merged into exMessage in the Finally block.
    ''' </summary>
    Public Shared Function UpdateExportControlConfig(ByVal inControlFile As String, ByVal outControlFile As String, ByVal configNodeName As String, ByRef exMessage As String) As Boolean
        ' This methods creates a modified control file by updating appropriate information
        '   inControlFile - full path and name of original control file
        '   outControlFile - full path and name of control file to be created
        '   configNodeName - name of active configuration node
        '   exMessage - contains the message (error message or warning message) to be returned to calling function
        Dim fInfoIn As FileInfo
        ' xsdPath is the schema file beside the input control file. outPath is where that schema
        ' is copied next to the output file.
        Dim xsdPath, outPath As String
        Dim exMessageBuff As String = ""
        Dim dataLocation As String
        ' xmlDoc holds the whole control file in memory. All edits are made on it before one write
        ' to outControlFile.
        Dim xmlDoc As XmlDocument
        Dim writer As XmlTextWriter
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim wkSpace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim featureCls As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable = Nothing

        Try
            dataLocation = ""
            exMessageBuff = ""

            fInfoIn = New FileInfo(inControlFile)
            ' Drops the last three characters of the file name and appends "xsd". For example,
            ' "control.xml" becomes "control." plus "xsd", which is "control.xsd" in the same
            ' folder.
            xsdPath = fInfoIn.DirectoryName & "\" & fInfoIn.Name.Remove(fInfoIn.Name.Length - 3) & "xsd"

            Dim fInfoOut As New FileInfo(outControlFile)
            'Need to copy schema file to the exported control file 
            If System.IO.File.Exists(xsdPath) Then
                ' The schema keeps the input file's base name but goes into the output folder. An
                ' existing schema file there is left as it is.
                outPath = fInfoOut.DirectoryName & "\" & fInfoIn.Name.Remove(fInfoIn.Name.Length - 3) & "xsd"
                If Not System.IO.File.Exists(outPath) Then
                    IO.File.Copy(xsdPath, outPath)
                End If
            End If

            ' set up variables to extract information from control file
            xmlDoc = New XmlDocument()
            ' With no resolver, Load does not fetch external DTDs or entities that the control
            ' file refers to.
            xmlDoc.XmlResolver = Nothing
            'load the XML document in the reader
            xmlDoc.Load(inControlFile)
            Dim apProgWrkMgr As ApProgworkMgr
            Dim mapElementName As String
            Try
                ' The map element name comes from the focus map of the program manager in the map.
                ' If that lookup throws, the name falls back to "Layers".
                apProgWrkMgr = ApProgMgrInMap
                mapElementName = apProgWrkMgr.GetElementName(apProgWrkMgr.pMxDoc.FocusMap)
            Catch ex As Exception
                mapElementName = "Layers"
            End Try

            ' One GP utilities object serves every lookup below: opening workspaces and datasets,
            ' and finding map layers and tables.
            Dim esriGPUtils2 As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
            ' workspaceUid numbers new workspaces from 1 up. workspaceList maps "Workspace1",
            ' "Workspace2" and so on to the upper-cased data location. The numbers stay contiguous
            ' so the ids can be rebuilt from Count later.
            Dim workspaceUid As Integer = 1
            Dim workspaceList As New Hashtable
            ' keep track of related tables whose source could not be identified - they will be removed from the exported control file
            Dim huc8Tables As New Hashtable
            ' keep track of related tables the has already been noted
            Dim huc8Tables_NoteAdded As New Hashtable

            ' now identify all of the layers/tables defined in the control file
            Dim dataNodes As System.Xml.XmlNodeList
            ' "//ELEMENT" picks up ELEMENT nodes at every depth, nested ones included. Nodes
            ' without both Identity and DatasetName attributes are skipped by the checks that
            ' follow.
            dataNodes = xmlDoc.SelectNodes("//ELEMENT")
            Dim dataNode, identityNode, datasetNameNode, hucTablesNode As XmlNode
            Dim identityType As String
            Dim identityValue As String
            Dim dsName As String
            Dim xpathStr As String
            Dim pApLayer As ApLayer

            Dim i As Long
            For i = 0 To (dataNodes.Count - 1)
                dataNode = dataNodes.Item(i)
                ' An element is handled only when it has both an Identity and a DatasetName
                ' attribute.
                If dataNode.Attributes.Count > 0 Then
                    identityNode = dataNode.Attributes.GetNamedItem("Identity")
                    If Not identityNode Is Nothing Then
                        datasetNameNode = dataNode.Attributes.GetNamedItem("DatasetName")
                        If Not datasetNameNode Is Nothing Then
                            identityType = identityNode.Value
                            ' dataLocation and pApLayer are reset for each element. Without this,
                            ' a previous element's source or layer would carry over to an element
                            ' that does not resolve.
                            dataLocation = ""
                            pApLayer = Nothing
                            ' With Identity "TagName", DatasetName holds a tag that is looked up
                            ' in the configuration node. The attribute is then rewritten to the
                            ' layer's alias name.
                            If StrComp(identityType, "TagName", CompareMethod.Text) = 0 Then
                                identityValue = datasetNameNode.Value
                                ' pApLayer stays set only on this branch. The field rewrite near
                                ' the end of the loop therefore applies only to TagName-identified
                                ' elements.
                                pApLayer = GetApLayer(apProgWrkMgr, configNodeName, mapElementName, identityValue, "", False, ApLayer.ApLayerType.Unknown, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Disabled, ApLayer.ApHas.Disabled, Nothing)
                                If Not pApLayer Is Nothing Then
                                    datasetNameNode.Value = pApLayer.AliasName
                                    dataLocation = pApLayer.TargetLocation

                                    ' An empty TargetLocation adds a warning and leaves
                                    ' dataLocation empty, so the element goes to the removal
                                    ' branch.
                                    If dataLocation = "" Then
                                        Dim sWarning As String = "Target location not specified for " & pApLayer.Name & " under ApLayer. The layer will not be exported."
                                        If exMessageBuff = "" Then
                                            exMessageBuff = sWarning
                                        Else
                                            exMessageBuff = exMessageBuff & vbCrLf & sWarning
                                        End If
                                    Else

                                        Try
                                            ' OpenFromString may throw for a location that does
                                            ' not open as a workspace. That case is treated the
                                            ' same as a missing workspace.
                                            pWorkspace = esriGPUtils2.OpenFromString(dataLocation)
                                        Catch ex As Exception
                                            'this exception happens if the dataLocation is a well known text
                                            pWorkspace = Nothing
                                        End Try
                                        If pWorkspace Is Nothing Then
                                            Dim sWarning As String = "Workspace " & dataLocation & " specified for " & pApLayer.Name & " does not exist. The layer will not be exported."
                                            ' Clearing dataLocation sends the element to the
                                            ' removal branch instead of giving it a workspace id.
                                            dataLocation = ""
                                            If exMessageBuff = "" Then
                                                exMessageBuff = sWarning
                                            Else
                                                exMessageBuff = exMessageBuff & vbCrLf & sWarning
                                            End If
                                        Else
                                            'if the workspace exists - confirm the dataset can be opened
                                            Try
                                                ' Tries to open location plus alias name. A Nothing
                                                ' result only adds a warning, and dataLocation is
                                                ' kept, so the element still gets a workspace id.
                                                Dim appctDs As ESRI.ArcGIS.Geodatabase.IDataset = esriGPUtils2.OpenDatasetFromLocation(dataLocation & "\" & pApLayer.AliasName)
                                                If appctDs Is Nothing Then
                                                    Dim sWarning As String = "Unable to open " & pApLayer.AliasName & " from " & dataLocation & ". The layer will not be exported."
                                                    If exMessageBuff = "" Then
                                                        exMessageBuff = sWarning
                                                    Else
                                                        exMessageBuff = exMessageBuff & vbCrLf & sWarning
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                ' An exception while opening the dataset stops the
                                                ' whole export with False, and no output file is
                                                ' written. The Finally block still appends the
                                                ' buffered warnings.
                                                exMessage = "Unable to open " & pApLayer.AliasName & " from " & pApLayer.TargetLocation & "!"
                                                UpdateExportControlConfig = False
                                                Exit Function
                                            End Try
                                        End If

                                    End If

                                Else
                                    ' No ApLayer matched the tag, so a warning is added and
                                    ' dataLocation stays empty. The element is then queued for
                                    ' removal.
                                    If exMessageBuff = "" Then
                                        exMessageBuff = "Workspace for Layer with TagName = " & identityValue & " could not be identified. The layer will not be exported."
                                    Else
                                        exMessageBuff = exMessageBuff & vbCrLf & "Workspace for Layer with TagName = " & identityValue & " could not be identified. The layer will not be exported."
                                    End If

                                End If
                            ElseIf StrComp(identityType, FN_LayerName, CompareMethod.Text) = 0 Then
                                ' This branch handles elements whose Identity matches
                                ' FN_LayerName. The dataset name is looked up as a feature layer
                                ' in the current map.
                                dsName = CStr(datasetNameNode.Value)
                                Dim pLayer As ESRI.ArcGIS.Carto.IFeatureLayer = esriGPUtils2.FindMapLayer(dsName)
                                If Not pLayer Is Nothing Then
                                    featureCls = pLayer.FeatureClass
                                    ' The feature class is cast to IDataset to reach its
                                    ' workspace. The workspace PathName becomes the data location,
                                    ' and DatasetName becomes the class alias name.
                                    Dim ds As ESRI.ArcGIS.Geodatabase.IDataset = featureCls
                                    wkSpace = ds.Workspace
                                    dataLocation = wkSpace.PathName
                                    datasetNameNode.Value = featureCls.AliasName
                                Else
                                    If exMessageBuff = "" Then
                                        exMessageBuff = "Layer " & dsName & " was not found in the map and will not be exported."
                                        ' huc8Tables_NoteAdded records names that already have a
                                        ' warning. The same missing layer named in two elements
                                        ' therefore produces only one warning line.
                                        ApConfigBasic.HashtableAddValue(huc8Tables_NoteAdded, dsName, dsName, False)
                                    Else
                                        ' A name already in the table returns a non-empty string,
                                        ' so its warning is not repeated.
                                        If ApConfigBasic.HashtableGetString(huc8Tables_NoteAdded, dsName, "") = "" Then
                                            ApConfigBasic.HashtableAddValue(huc8Tables_NoteAdded, dsName, dsName, False)
                                            exMessageBuff = exMessageBuff & vbCrLf & "Layer " & dsName & " was not found in the map and will not be exported."
                                        End If
                                    End If
                                End If
                            ElseIf StrComp(identityType, "TableName", CompareMethod.Text) = 0 Then
                                ' With Identity "TableName", the name is searched for among the
                                ' map's tables. The workspace path becomes the data location, and
                                ' DatasetName becomes the table's BrowseName.
                                dsName = CStr(datasetNameNode.Value)
                                pTable = esriGPUtils2.FindMapTable(dsName)
                                If Not pTable Is Nothing Then
                                    Dim ds As ESRI.ArcGIS.Geodatabase.IDataset = pTable
                                    wkSpace = ds.Workspace
                                    dataLocation = wkSpace.PathName
                                    datasetNameNode.Value = ds.BrowseName
                                Else
                                    If exMessageBuff = "" Then
                                        exMessageBuff = "Table " & dsName & " was not found in the map and will not be exported."
                                        ApConfigBasic.HashtableAddValue(huc8Tables_NoteAdded, dsName, dsName, False)
                                    Else
                                        ' The same de-duplication as for layers applies. Layer and
                                        ' table warnings share one table, so one warning covers a
                                        ' name used by either kind.
                                        If ApConfigBasic.HashtableGetString(huc8Tables_NoteAdded, dsName, "") = "" Then
                                            ApConfigBasic.HashtableAddValue(huc8Tables_NoteAdded, dsName, dsName, False)
                                            exMessageBuff = exMessageBuff & vbCrLf & "Table " & dsName & " was not found in the map and will not be exported."
                                        End If
                                    End If
                                End If
                            End If
                            ' now remove the ElementIdentify attribute 
                            dataNode.Attributes.RemoveNamedItem("Identity")
                            ' now get the Datalocation attribute 
                            identityNode = dataNode.Attributes.GetNamedItem("DataLocation")

                            'first verify if datalocation is defined
                            If dataLocation <> "" Then
                                ' Locations are compared upper-cased. For example, "C:\Data\a.gdb"
                                ' and "c:\data\A.GDB" share one WorkspaceN id instead of getting
                                ' two.
                                If workspaceList.ContainsValue(UCase(dataLocation)) Then
                                    Dim workspaceSUId As Object
                                    'existing workspace - get the corresponding workspace ID
                                    workspaceSUId = ReturnHashKeyForValue(workspaceList, UCase(dataLocation))
                                    If Not workspaceSUId Is Nothing Then
                                        identityNode.Value = CStr(workspaceSUId)
                                    End If
                                Else
                                    'new workspace - insert the information
                                    identityNode.Value = "Workspace" & CStr(workspaceUid)
                                    ' add it to the workspace list
                                    workspaceList.Add("Workspace" & CStr(workspaceUid), UCase(dataLocation))
                                    ' The counter goes up only after a new entry is added, which
                                    ' keeps the ids contiguous from 1 to workspaceList.Count.
                                    workspaceUid = workspaceUid + 1
                                End If

                            Else
                                ' the source of this dataset could not be found in the current map,
                                ' record the related table information so that it can be removed
                                Try

                                    ' For an unresolved element, an XPath is stored that finds it
                                    ' again by its full node path and DatasetName. The key is its
                                    ' FN_HUCFIELD value plus "|" plus the name. A repeated key
                                    ' makes Add throw, the empty Catch swallows it, and the first
                                    ' entry is kept.
                                    Dim aHUCFieldsNd As System.Xml.XmlNode = dataNode
                                    Dim attrHUCFieldNd As XmlAttribute = DirectCast(dataNode.Attributes.GetNamedItem(FN_HUCFIELD), XmlAttribute)
                                    If Not attrHUCFieldNd Is Nothing Then
                                        Dim huc8Value As String = attrHUCFieldNd.Value
                                        Dim attrDatasetNmNd As XmlAttribute = DirectCast(dataNode.Attributes.GetNamedItem("DatasetName"), XmlAttribute)
                                        If Not attrDatasetNmNd Is Nothing Then
                                            Dim layerName As String = attrDatasetNmNd.Value
                                            ' XPathLiteral quotes the name safely. For example,
                                            ' O'Neil is wrapped in double quotes, so the
                                            ' apostrophe does not end the literal.
                                            xpathStr = "//" & apProgWrkMgr.XMLMgr.GetFullPath(aHUCFieldsNd) & "[@DatasetName=" & XPathLiteral(layerName) & "]"
                                            huc8Tables.Add(huc8Value & "|" & layerName, xpathStr)
                                        End If
                                    End If

                                Catch ex As Exception
                                End Try

                            End If

                            ' The field rewrite runs only for TagName-resolved layers whose
                            ' FN_HUCFIELD attribute equals "Datasetdata", compared without regard
                            ' to case.
                            If Not pApLayer Is Nothing Then
                                'find the HUCFields_dataset linked to the "Datasetdata"
                                datasetNameNode = dataNode.Attributes.GetNamedItem(FN_HUCFIELD)
                                If Not datasetNameNode Is Nothing AndAlso StrComp(datasetNameNode.Value, "Datasetdata", CompareMethod.Text) = 0 Then
                                    ' you have found the table Datasetdata
                                    Dim fieldTagNameNodes As XmlNodeList = dataNode.SelectNodes("ELEMENT/ELEMENT")
                                    Dim j As Long
                                    For j = 0 To (fieldTagNameNodes.Count - 1)
                                        Dim tagNode As XmlNode = fieldTagNameNodes.Item(j)
                                        If Not tagNode Is Nothing Then
                                            Dim identityAttr As XmlNode = tagNode.Attributes.GetNamedItem("Identity")
                                            If Not identityAttr Is Nothing Then
                                                hucTablesNode = tagNode.Attributes.GetNamedItem("IdentityValue")
                                                If Not hucTablesNode Is Nothing Then
                                                    Dim fieldIdentifier As String = identityAttr.Value
                                                    ' A field identified by TagName is switched to
                                                    ' "FieldName", and its IdentityValue becomes the
                                                    ' field alias. If no field matches, Identity still
                                                    ' becomes "FieldName" but the value keeps the tag.
                                                    If StrComp(fieldIdentifier, "TagName", CompareMethod.Text) = 0 Then
                                                        identityAttr.Value = "FieldName"
                                                        Dim fieldTagName As String = hucTablesNode.Value
                                                        Dim pApField As ApField = pApLayer.Fields.GetApFieldByTagName(fieldTagName)
                                                        If Not pApField Is Nothing Then
                                                            hucTablesNode.Value = pApField.AliasName
                                                        End If
                                                    ElseIf StrComp(fieldIdentifier, "FieldName", CompareMethod.Text) = 0 Then
                                                        Dim fieldName As String = hucTablesNode.Value
                                                        Dim pApField As ApField = pApLayer.Fields.GetApFieldByName(fieldName)
                                                        If Not pApField Is Nothing Then
                                                            hucTablesNode.Value = pApField.AliasName
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next j
                                End If
                            End If
                        End If
                    End If
                End If
            Next i

            ' remove the related tables whose source could not be identified
            Dim huc8Key As String
            Dim huc8Node As XmlNode
            ' Removal waits until the scan is over, so the node list being walked is not changed
            ' while it is in use. An XPath that no longer matches, or a node with no parent, is
            ' skipped.
            For Each huc8Key In huc8Tables.Keys
                xpathStr = CStr(huc8Tables(huc8Key))
                huc8Node = xmlDoc.SelectSingleNode(xpathStr)
                If Not huc8Node Is Nothing AndAlso Not huc8Node.ParentNode Is Nothing Then
                    huc8Node.ParentNode.RemoveChild(huc8Node)
                End If
            Next

            ' If no element resolved to any workspace, the export fails and no output file is
            ' written.
            If workspaceList.Count = 0 Then
                If exMessage = "" Then
                    exMessage = "The source workspace cannot be defined for any of the layer(s)/table(s) defined in the control file."
                Else
                    exMessage = exMessage & vbCrLf & "The source workspace cannot be defined for any of the layer(s)/table(s) defined in the control file."
                End If
                UpdateExportControlConfig = False
                Exit Function

            End If

            ' Adding workspaces to control file
            For i = workspaceList.Count - 1 To 0 Step -1
                ' The loop counts down because CreateWorkspaceNode inserts each node before ROOT's
                ' first child. With three ids, Workspace3 goes in first, then 2, then 1, so the
                ' file lists 1, 2, 3. The keys are rebuilt from i+1, which depends on the
                ' contiguous numbering.
                dataLocation = CStr(workspaceList("Workspace" & CStr(i + 1)))
                Dim workspaceSUId As String = "Workspace" & CStr(i + 1)
                ' The first WORKSPACE node that fails to be created aborts the export with False.
                If CreateWorkspaceNode(xmlDoc, workspaceSUId, dataLocation, exMessage) = False Then
                    UpdateExportControlConfig = False
                    Exit Function
                End If
            Next i

            'output the xmlfile - whitespace is preserved
            xmlDoc.PreserveWhitespace = True
            ' The output file is written in the system default encoding through an XmlTextWriter,
            ' and it replaces any existing outControlFile.
            writer = New XmlTextWriter(outControlFile, System.Text.Encoding.Default)
            'write the document to the file
            xmlDoc.WriteTo(writer)
            writer.Flush()
            'finalize the writing
            writer.Close()

            ' True is returned even when warnings were gathered. Callers should still check
            ' exMessage for layers that were left out.
            UpdateExportControlConfig = True

        Catch ex As Exception
            exMessage = ex.ToString
            UpdateExportControlConfig = False
        Finally
            ' The Finally block also runs on every Exit Function. Buffered warnings therefore
            ' always reach the caller, after any error text.
            If exMessageBuff <> "" Then
                If exMessage = "" Then
                    exMessage = exMessageBuff
                Else
                    exMessage = exMessage & vbCrLf & exMessageBuff
                End If
            End If
            ' Releases the COM objects still held in these variables. Each variable holds only
            ' what the last element assigned to it.
            If Not pWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
            If Not wkSpace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(wkSpace)
                wkSpace = Nothing
            End If
            If Not featureCls Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(featureCls)
                featureCls = Nothing
            End If
            If Not pTable Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
            xmlDoc = Nothing
            writer = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Adds a WORKSPACE node with the given id as ROOT's first child. A child element under it
    ''' records the path, with the element chosen by the path's suffix. Returns True when the node
    ''' is added or the path is already recorded, and False on an exception.
    ''' </summary>
    Public Shared Function CreateWorkspaceNode(ByRef xmlDoc As XmlDocument, ByRef workspaceName As String, ByVal workspacePath As String, ByRef exMessage As String) As Boolean
        ' creates a XML node for workspace and inserts it ahead of the first node in the XML file
        Try
            Dim pNode As XmlNode
            Dim newNode As XmlNode
            Dim attr As XmlNode

            ' ROOT is searched anywhere in the document. If it is missing, root is Nothing,
            ' InsertBefore throws, and the Catch returns False.
            Dim root As XmlNode = xmlDoc.SelectSingleNode("//ROOT")
            Dim workspaceNodes As XmlNodeList = xmlDoc.SelectNodes("//WORKSPACE")
            'check whether the workspace is already recorded
            Dim i As Long
            ' Returns early when an existing WORKSPACE node's inner text contains workspacePath as
            ' a substring. Nothing is added in that case.
            For i = 0 To (workspaceNodes.Count - 1)
                newNode = workspaceNodes.Item(i)
                If newNode.InnerText.Contains(workspacePath) Then
                    Return True
                End If
            Next i

            'CreateWorkspace node
            pNode = xmlDoc.CreateNode(XmlNodeType.Element, "WORKSPACE", Nothing)
            ' The workspace id, such as "Workspace1", is stored in an attribute named by
            ' FN_HUCFIELD.
            attr = xmlDoc.CreateNode(XmlNodeType.Attribute, FN_HUCFIELD, Nothing)
            attr.Value = workspaceName
            pNode.Attributes.SetNamedItem(attr)
            ' InsertBefore returns the inserted node, which then receives the location child.
            newNode = root.InsertBefore(pNode, root.FirstChild)

            'Workspace Location
            If UCase(workspacePath).EndsWith(".MDB") Then
                attr = xmlDoc.CreateNode(XmlNodeType.Attribute, "Database_Location", Nothing)
                attr.Value = workspacePath
                pNode = xmlDoc.CreateNode(XmlNodeType.Element, "ACCESS_DATABASE", Nothing)
                pNode.Attributes.SetNamedItem(attr)
                newNode.AppendChild(pNode)

            ElseIf UCase(workspacePath).EndsWith(".GDB") Then
                attr = xmlDoc.CreateNode(XmlNodeType.Attribute, "Database_Location", Nothing)
                attr.Value = workspacePath
                pNode = xmlDoc.CreateNode(XmlNodeType.Element, "GEODATABASE", Nothing)
                pNode.Attributes.SetNamedItem(attr)
                newNode.AppendChild(pNode)

            ElseIf UCase(workspacePath).EndsWith(".SDE") Then
                ' A .SDE path gets an ENTERPRISE_SDE_GEODATABASE child. Any other suffix leaves
                ' the WORKSPACE node with only its id attribute.
                attr = xmlDoc.CreateNode(XmlNodeType.Attribute, "Sde_Workspcace_File", Nothing)
                attr.Value = workspacePath
                pNode = xmlDoc.CreateNode(XmlNodeType.Element, "ENTERPRISE_SDE_GEODATABASE", Nothing)
                pNode.Attributes.SetNamedItem(attr)
                newNode.AppendChild(pNode)

            End If
            Return True
        Catch ex As Exception
            exMessage = ex.ToString
            ' On an exception, exMessage is overwritten with the exception text and False is
            ' returned.
            CreateWorkspaceNode = False
        End Try
    End Function


    ''' <summary>
    ''' Scans every key in turn and returns the first whose value compares equal. It returns Nothing
    ''' when none matches or on an error. Hashtable order is not fixed, so with repeated values any
    ''' matching key may come back. UpdateExportControlConfig adds a value only when it is not
    ''' already present, so its values are unique.
    ''' </summary>
    Public Shared Function ReturnHashKeyForValue(ByVal hashTable As Hashtable, ByVal value As Object) As Object
        Try
            Dim aKey As Object
            For Each aKey In hashTable.Keys
                If hashTable.Item(aKey) = value Then
                    Return aKey
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Shared Function XPathLiteral(ByVal value As String) As String
        ' An XPath 1.0 string literal cannot escape its own quote character, so the value is
        ' wrapped in whichever quote it does not contain.
        If Not value.Contains("'") Then Return "'" & value & "'"
        If Not value.Contains("""") Then Return """" & value & """"
        ' With both quote kinds present, the value is split at each apostrophe and rebuilt with
        ' concat. For example, a'b"c becomes concat('a',"'",'b"c').
        Return "concat('" & value.Replace("'", "',""'"",'") & "')"
    End Function


#End Region

#End Region

End Class
