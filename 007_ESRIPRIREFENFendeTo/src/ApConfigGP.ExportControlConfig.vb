' Wraps ArcGIS geoprocessing tools that create feature classes and raster catalogs, copies files
' between directories, and rewrites export control XML so that each dataset entry points at a
' numbered workspace node. The geoprocessing helpers run a tool by name with positional arguments.
' They turn error-level results into text through ReturnGPMessages, then reopen the created
' dataset by its path. UpdateExportControlConfig walks the ELEMENT nodes, resolves each dataset to
' a workspace path through the ApLayer configuration or the current map, and collects the distinct
' paths in a hashtable. Only after that walk does it remove the unresolved elements and call
' CreateWorkspaceNode for each collected path, and then it writes the new file. Errors and
' warnings go back to callers through ByRef message strings rather than as exceptions.
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports System.Xml
Imports System.IO

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro


''' <summary>
''' XML Utility,this class contains code for modifying, creating xml nodes.
''' 
''' </summary>
''' <remarks></remarks>
Partial Public Class ApConfigGP
    Inherits ApConfig
#Region "Geoprocessing Utilities"
    ''' <summary>
    ''' Creates a new feature class with the given path, name and geometry type, NO OVERWRITE ALLOWED
    ''' This is a geoprocessor tool function.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="layerName"></param>
    ''' <param name="geomType"></param>
    ''' <param name="exMessage"></param>
    ''' <param name="templateName"></param>
    ''' <param name="hasZ"></param>
    ''' <param name="hasM"></param>
    ''' <param name="spatialRef"></param>
    ''' <param name="addtoMap"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateFeatureClassGP(ByVal path As String, ByVal layerName As String, ByVal geomType As ESRI.ArcGIS.Geometry.esriGeometryType, ByRef exMessage As String, Optional ByVal templateName As String = "", Optional ByVal hasZ As String = "", Optional ByVal hasM As String = "", Optional ByVal spatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing, Optional ByVal addtoMap As Boolean = False) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
        Dim geomTypeString As String
        Dim gpResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
        ' Holds the geoprocessor's original AddOutputsToMap value so the Finally block can restore
        ' it after the tool has run with the caller's addtoMap choice.
        Dim addToMapSettings As Boolean
        Dim pGPUtils As New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

        Try
            geomTypeString = ReturnGeometryTypeString(geomType, exMessage)
            Dim pGPvariants As ESRI.ArcGIS.esriSystem.IVariantArray = New ESRI.ArcGIS.esriSystem.VarArrayClass

            ' Arguments are positional and follow the CreateFeatureClass_management order: output
            ' path, name, geometry type, template, has M, has Z, spatial reference. That is why
            ' hasM is added before hasZ, even though the signature lists them the other way round.
            pGPvariants.Add(path)
            pGPvariants.Add(layerName)
            pGPvariants.Add(geomTypeString)
            pGPvariants.Add(templateName)
            pGPvariants.Add(hasM)
            pGPvariants.Add(hasZ)
            pGPvariants.Add(spatialRef)

            ' A new geoprocessor is created on each call, so the AddOutputsToMap change applies
            ' only to this instance.
            pGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            addToMapSettings = pGeoProcessor.AddOutputsToMap
            pGeoProcessor.AddOutputsToMap = addtoMap

            ' A tool failure can either throw, which lands in the outer Catch, or return a result
            ' whose severity is checked next. Warnings below error severity are discarded, and
            ' exMessage is cleared.
            gpResult = pGeoProcessor.Execute("CreateFeatureClass_management", pGPvariants, Nothing)
            If gpResult.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                exMessage = ""
            Else
                exMessage = ReturnGPMessages(gpResult)
            End If

            ' The feature class is reopened by its full path even when the tool reported an error,
            ' so a class that already exists under that name is returned along with the messages.
            ' If the open fails, its error is appended to any tool messages and Nothing is
            ' returned.
            Try
                pFeatureClass = pGPUtils.OpenFeatureClassFromString(path & "\" & layerName)
            Catch ex3 As Exception
                exMessage += ex3.Message & " Could not open layer " & path & "\" & layerName & "."
                Return Nothing
            End Try
        Catch ex As Exception
            exMessage = ex.ToString
            Return Nothing
        Finally
            ' Runs on every exit path. The Nothing check covers an exception thrown before the
            ' geoprocessor was created.
            If Not pGeoProcessor Is Nothing Then pGeoProcessor.AddOutputsToMap = addToMapSettings
        End Try
        Return pFeatureClass
    End Function
    ''' <summary>
    ''' Creates a new RC on the disk without checking for the existence of one of the same name. This is a geoprocessor tool function.
    ''' </summary>
    ''' <param name="apLayer"></param>
    ''' <param name="exMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateRasterCatalogGP(ByVal apLayer As ApLayer, ByRef exMessage As String) As ESRI.ArcGIS.Geodatabase.IDataset

        Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
        Dim gpResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult

        ' Only the target location and the layer name are passed, so the tool's remaining
        ' parameters are left unset.
        Try
            Dim pGPUtils As New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            Dim pGPvariants As ESRI.ArcGIS.esriSystem.IVariantArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            pGPvariants.Add(apLayer.TargetLocation)
            pGPvariants.Add(apLayer.Name)
            pGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            gpResult = pGeoProcessor.Execute("CreateRasterCatalog_management", pGPvariants, Nothing)
            If gpResult.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                exMessage = ""
            Else
                exMessage = ReturnGPMessages(gpResult)
            End If
            ' The dataset is opened from TargetLocation\Name whatever the tool's severity was, so
            ' a catalog that already exists with that name is returned together with any error
            ' messages.
            Return pGPUtils.OpenDatasetFromLocation(apLayer.TargetLocation & "\" & apLayer.Name)
        Catch ex As Exception
            ' After an exception the function ends without an explicit Return, so the caller
            ' receives Nothing and finds the full exception text in exMessage.
            exMessage = ex.ToString
        End Try
    End Function
    ''' <summary>
    ''' Returns the string description of the geometry type based on the ESRI esriGeometryType enumeration.
    ''' </summary>
    ''' <param name="geometryType"></param>
    ''' <param name="exceptionMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReturnGeometryTypeString(ByVal geometryType As ESRI.ArcGIS.Geometry.esriGeometryType, ByRef exceptionMessage As String) As String
        Try
            ' POLYGON is the starting value, so any geometry type not listed below falls through
            ' to it; for example, esriGeometryEnvelope yields "POLYGON" rather than an error.
            Dim geometryTypeString As String = "POLYGON"
            Select Case geometryType
                Case esriGeometryType.esriGeometryPoint
                    geometryTypeString = "POINT"
                Case esriGeometryType.esriGeometryMultipoint
                    geometryTypeString = "MULTIPOINT"
                Case esriGeometryType.esriGeometryPolyline
                    geometryTypeString = "POLYLINE"
                Case esriGeometryType.esriGeometryPolygon
                    geometryTypeString = "POLYGON"
            End Select
            Return geometryTypeString
        Catch ex As Exception
            ' Callers then get an empty string, with the message and stack trace joined by a
            ' comma.
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return ""
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Used to convert gp result messages to a string
    ''' </summary>
    ''' <param name="gpResult"></param>
    ''' <returns>Returns a string containing the messages returned by a GP result</returns>
    ''' <remarks></remarks>
    Public Shared Function ReturnGPMessages(ByVal gpResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult) As String
        ' The string starts unassigned, and VB concatenation treats it as empty, so each message
        ' is prefixed with a line break. For example, messages A and B give vbCrLf & A & vbCrLf &
        ' B. With zero messages the loop is skipped and the unassigned string is returned.
        Dim strFoo As String
        Dim i As Long
        For i = 0 To gpResult.MessageCount - 1
            strFoo = strFoo & vbCrLf & gpResult.GetMessage(i)
        Next i
        Return strFoo
    End Function
#End Region

#Region "Functions that take ApLayer collections and return ApLayer collections"
    ''' <summary>
    ''' This function takes as input an ApProgworkMgr, the config name and map element name of an apLayers collection that will be changed. It uses the unique ids stored in the ApLayer objects
    ''' and returns a code reference to the appropriate Dataset by comparing the unique id passed in to each dataset in the code reference collection. This is done to accommodate the case where
    ''' the code reference collection might be missing one or more associated ApLayers, or the ApLayer collection is not in the same order as the code reference collection. This function assumes
    ''' that the relationship between ApLayers and Datasets is 1:1 based on the unique id.
    ''' </summary>
    ''' <param name="configNodeName"></param>
    ''' <param name="mapElementName"></param>
    ''' <param name="apLayers">A APLayers object to fill or modify</param>
    ''' <param name="gpValues">A hashtable of code references keyed on tagname</param>
    ''' <param name="exMessage"></param>
    ''' <param name="spRef">A spatial reference specified to be used when creating new layers. Used to ignore the spatial reference in the code reference.</param>
    ''' <returns>Returns the updated APLayers collection</returns>
    ''' <remarks></remarks>
    Public Shared Function GetApLayersByGPValueCollection( _
                ByRef apProgMgr As ApProgworkMgr, ByVal configNodeName As String, ByVal mapElementName As String, _
                ByVal apLayers As ApLayers, ByVal gpValues As Hashtable, ByRef exMessage As String, _
                Optional ByRef spRef As ISpatialReference = Nothing, Optional ByRef exWarning As String = "") As ApLayers

        ' Builds a new collection, keyed by TagName, in the order apLayers.Values yields its
        ' items. The ApLayer objects themselves are updated in place, so the input collection sees
        ' the same changes.
        Try
            Dim tmplayers As New ApLayers
            Dim tmpGPValue As IGPValue
            For Each tmpLayer As ApLayer In apLayers.Values
                ' Hashtable.Item returns Nothing when no GP value is stored under the tag name,
                ' and that Nothing is passed on to the update routine.
                tmpGPValue = gpValues.Item(tmpLayer.TagName)
                Dim exCreate As String = ""
                ' Input layers receive exWarning and output layers receive spRef; neither routine
                ' gets both.
                If tmpLayer.ForInput Then
                    UpdateInputApLayerWithData(apProgMgr, configNodeName, mapElementName, tmpGPValue, tmpLayer, exCreate, exWarning)
                Else
                    UpdateOutputApLayerWithData(apProgMgr, configNodeName, mapElementName, tmpGPValue, tmpLayer, exCreate, spRef)
                End If
                ' Per-layer errors do not stop the loop. They are joined by line breaks and
                ' appended after any text the caller already placed in exMessage.
                If (exCreate <> "") Then
                    If (exMessage <> "") Then
                        exMessage = exMessage & vbCrLf & exCreate
                    Else
                        exMessage = exCreate
                    End If
                End If
                tmplayers.Add(tmpLayer, tmpLayer.TagName)
            Next
            Return tmplayers
        Catch ex As Exception
            ' An exception discards the partial collection and replaces, rather than appends to,
            ' exMessage; the function then returns Nothing.
            exMessage = ex.ToString
        End Try
        Return Nothing
    End Function
#End Region

#Region "Batch processing utilities"
    ''' <summary>
    ''' Copies all files of the source directory and of its immediate sub-directories to the target directory.
    ''' The sub-directories are created in the target directory and existing files there are overwritten.
    ''' </summary>
    ''' <param name="fromPath">Source path</param>
    ''' <param name="toPath">Target path</param>
    ''' <returns>False if an error occurred, otherwise True</returns>
    ''' <remarks>Nothing is copied unless both directories exist.</remarks>
    Public Shared Function CopyDirectoryFiles(ByVal fromPath As String, ByVal toPath As String) As Boolean
        ' Copies one level deep only: files inside sub-sub-directories are not copied.
        Try
            Dim pDI As New DirectoryInfo(fromPath)
            Dim pDI2 As New DirectoryInfo(toPath)
            ' When either directory is missing, nothing is copied and the function still returns
            ' True, so True does not mean that files were copied.
            If pDI.Exists = True AndAlso pDI2.Exists = True Then

                Dim pFileInfo As FileInfo
                For Each pFileInfo In pDI.GetFiles()
                    Dim pFileInfo2 As FileInfo = New FileInfo(pDI2.FullName & "\" & pFileInfo.Name)
                    ' Deleting first lets CopyTo, which is called without its overwrite flag,
                    ' succeed when the target file already exists.
                    If pFileInfo2.Exists Then pFileInfo2.Delete()
                    pFileInfo.CopyTo(pFileInfo2.FullName)
                Next

                Dim pDirInfo As DirectoryInfo
                For Each pDirInfo In pDI.GetDirectories
                    ' A sub-directory that already exists in the target is reused.
                    pDI2.CreateSubdirectory(pDirInfo.Name)
                    For Each pFileInfo In pDirInfo.GetFiles
                        Dim pFileInfo2 As FileInfo = New FileInfo(pDI2.FullName & "\" & pDirInfo.Name & "\" & pFileInfo.Name)
                        If pFileInfo2.Exists Then pFileInfo2.Delete()
                        pFileInfo.CopyTo(pFileInfo2.FullName)
                    Next
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Copies files from the source directory that have the specified file extension and moves them to a new directory.
    ''' </summary>
    ''' <param name="fromPath">Source path</param>
    ''' <param name="toPath">Destination path</param>
    ''' <param name="fileExtension">File extension to copy (must start with a '.')</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>Returns true</remarks>
    Public Shared Function CopyFiles(ByVal fromPath As String, ByVal toPath As String, ByVal fileExtension As String) As Boolean
        Try
            Dim pDI As New DirectoryInfo(fromPath)
            Dim pDI2 As New DirectoryInfo(toPath)
            ' As in CopyDirectoryFiles, missing directories give True with nothing copied.
            If pDI.Exists = True AndAlso pDI2.Exists = True Then

                Dim pFileInfo As FileInfo
                For Each pFileInfo In pDI.GetFiles()
                    ' FileInfo.Extension includes the leading dot and the comparison ignores case,
                    ' so ".SHP" matches a.shp while "shp" matches nothing.
                    If StrComp(pFileInfo.Extension, fileExtension, CompareMethod.Text) = 0 Then
                        Dim pFileInfo2 As FileInfo = New FileInfo(pDI2.FullName & "\" & pFileInfo.Name)
                        If pFileInfo2.Exists Then pFileInfo2.Delete()
                        pFileInfo.CopyTo(pFileInfo2.FullName)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        Finally

        End Try
    End Function
#End Region

#Region "Export control file utilities"
    ''' <summary>
    ''' Reads an export control file, resolves the layers and tables it names to their data sources and
    ''' writes a new control file with one workspace node for each data source.
    ''' </summary>
    ''' <param name="inControlFile">Source control file</param>
    ''' <param name="outControlFile">Control file to write</param>
    ''' <param name="configNodeName"></param>
    ''' <param name="exMessage"></param>
    ''' <returns>True if the new control file was written</returns>
    ''' <remarks>Layers without a source workspace are removed from the new control file.</remarks>
    Public Shared Function UpdateExportControlConfig(ByVal inControlFile As String, ByVal outControlFile As String, ByVal configNodeName As String, ByRef exMessage As String) As Boolean
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        ' Warnings collect across all elements and are merged into exMessage only in the Finally
        ' block, after any error text.
        Dim warnings As String = Nothing
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable = Nothing
        Dim pDSWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim pApLayer As ApLayer = Nothing
        Dim pApProgMgr As ApProgworkMgr = Nothing
        Dim pNode As XmlNode
        Dim xPath As String
        Dim targetLocation As String
        Dim xmlDoc As XmlDocument
        Dim xmlWriter As XmlTextWriter

        Try
            Dim pApField As ApField
            Dim fieldName As String
            Dim fieldNode As XmlNode
            Dim fieldNodes As XmlNodeList
            Dim fieldTagName As String
            Dim tagName As String
            Dim dataLocationAttr As XmlNode
            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
            Dim valueAttr As XmlNode
            Dim elementNode As XmlNode
            Dim elementNodes As XmlNodeList
            Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim fieldIdentity As String
            Dim fieldIdentityAttr As XmlNode
            Dim inFileInfo As FileInfo
            Dim inSchemaFile As String
            Dim pGPUtils As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
            Dim i As Long
            Dim identity As String
            Dim identityAttr As XmlNode
            Dim j As Long
            Dim hashKey As Object
            Dim layerName As String
            Dim mapElementName As String
            Dim hucKey As String
            Dim nodesToRemove As Hashtable
            Dim removeNode As XmlNode
            Dim outFileInfo As FileInfo
            Dim workspaceIndex As Integer
            Dim workspaces As Hashtable
            Dim outSchemaFile As String
            Dim nodeName As String
            Dim workspaceName As String

            targetLocation = ""
            warnings = ""
            inFileInfo = New FileInfo(inControlFile)
            ' Remove(Length - 3) strips the last three characters of the file name, so export.xml
            ' gives export.xsd beside the input. The same base name is reused for the copy in the
            ' output directory.
            inSchemaFile = inFileInfo.DirectoryName & "\" & inFileInfo.Name.Remove(inFileInfo.Name.Length - 3) & "xsd"
            outFileInfo = New FileInfo(outControlFile)
            If File.Exists(inSchemaFile) Then
                outSchemaFile = outFileInfo.DirectoryName & "\" & inFileInfo.Name.Remove(inFileInfo.Name.Length - 3) & "xsd"
                ' A schema file already present in the output directory is left unchanged.
                If Not File.Exists(outSchemaFile) Then
                    File.Copy(inSchemaFile, outSchemaFile)
                End If
            End If

            xmlDoc = New XmlDocument
            ' With no resolver, Load does not fetch external DTDs or entities that the control
            ' file references.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(inControlFile)

            Try
                ' If the program manager or its focus map cannot be reached, the element name
                ' falls back to Layers.
                pApProgMgr = ApProgMgrInMap
                mapElementName = pApProgMgr.GetElementName(pApProgMgr.pMxDoc.FocusMap)
            Catch ex1 As Exception
                mapElementName = "Layers"
            End Try

            pGPUtils = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            ' workspaces maps the generated keys Workspace1, Workspace2 and so on to upper-cased
            ' paths. workspaceIndex is the next number to hand out, so the keys run without gaps
            ' from 1, and the writing loop below relies on that.
            workspaceIndex = 1
            workspaces = New Hashtable
            ' Maps an element's FN_HUCFIELD value to an XPath that finds the element again after
            ' the walk.
            nodesToRemove = New Hashtable

            ' Selects ELEMENT nodes at any depth, so field-level children are visited too; they
            ' are processed only if they carry both the Identity and DatasetName attributes.
            elementNodes = xmlDoc.SelectNodes("//ELEMENT")
            For i = 0 To elementNodes.Count - 1
                elementNode = elementNodes.Item(i)
                If elementNode.Attributes.Count > 0 Then
                    identityAttr = elementNode.Attributes.GetNamedItem("Identity")
                    If Not identityAttr Is Nothing Then
                        valueAttr = elementNode.Attributes.GetNamedItem("DatasetName")
                        If Not valueAttr Is Nothing Then
                            identity = identityAttr.Value
                            ' Reset for each element so that a location or layer resolved for an
                            ' earlier element is not carried over.
                            targetLocation = ""
                            pApLayer = Nothing
                            ' Identity values are matched without regard to case. An unrecognised
                            ' value leaves targetLocation empty, so the element is scheduled for
                            ' removal.
                            If StrComp(identity, "TagName", CompareMethod.Text) = 0 Then
                                tagName = valueAttr.Value
                                ' Resolves the tag name through GetApLayer; the fixed arguments
                                ' after tagName do not come from the control file.
                                pApLayer = GetApLayer(pApProgMgr, configNodeName, mapElementName, tagName, "", False, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                                If Not pApLayer Is Nothing Then
                                    ' DatasetName is rewritten to the alias before the location is
                                    ' checked, so it stays rewritten even when the element is
                                    ' later dropped.
                                    valueAttr.Value = pApLayer.AliasName
                                    targetLocation = pApLayer.TargetLocation
                                    If targetLocation = "" Then
                                        Dim sWarning As String = "Target location not specified for " & pApLayer.Name & " under ApLayer. The layer will not be exported."
                                        If warnings = "" Then
                                            warnings = sWarning
                                        Else
                                            warnings = warnings & vbCrLf & sWarning
                                        End If
                                    Else
                                        Try
                                            ' An open that throws is treated the same as one that
                                            ' returns Nothing.
                                            pWorkspace = pGPUtils.OpenFromString(targetLocation)
                                        Catch ex2 As Exception
                                            pWorkspace = Nothing
                                        End Try
                                        If pWorkspace Is Nothing Then
                                            Dim sWarning As String = "Workspace " & targetLocation & " specified for " & pApLayer.Name & " does not exist. The layer will not be exported."
                                            ' Clearing the location sends this element to the
                                            ' removal list instead of the workspace table.
                                            targetLocation = ""
                                            If warnings = "" Then
                                                warnings = sWarning
                                            Else
                                                warnings = warnings & vbCrLf & sWarning
                                            End If
                                        Else
                                            Try
                                                pDataset = pGPUtils.OpenDatasetFromLocation(targetLocation & "\" & pApLayer.AliasName)
                                                ' A dataset that opens as Nothing only adds a
                                                ' warning; targetLocation is kept, so the element
                                                ' still receives a workspace.
                                                If pDataset Is Nothing Then
                                                    Dim sWarning As String = "Unable to open " & pApLayer.AliasName & " from " & targetLocation & ". The layer will not be exported."
                                                    If warnings = "" Then
                                                        warnings = sWarning
                                                    Else
                                                        warnings = warnings & vbCrLf & sWarning
                                                    End If
                                                End If
                                            Catch ex3 As Exception
                                                ' Unlike a Nothing result, an exception here ends
                                                ' the whole update with False; Finally still appends
                                                ' the warnings collected so far.
                                                exMessage = "Unable to open " & pApLayer.AliasName & " from " & pApLayer.TargetLocation & "!"
                                                Return False
                                            End Try
                                        End If
                                    End If
                                ElseIf warnings = "" Then
                                    warnings = "Workspace for Layer with TagName = " & tagName & " could not be identified. The layer will not be exported."
                                Else
                                    warnings = warnings & vbCrLf & "Workspace for Layer with TagName = " & tagName & " could not be identified. The layer will not be exported."
                                End If
                            ElseIf StrComp(identity, "LayerName", CompareMethod.Text) = 0 Then
                                layerName = valueAttr.Value
                                ' LayerName and TableName identities are resolved against the
                                ' current map rather than the configuration, and they leave
                                ' pApLayer as Nothing, so the field rewriting below is skipped for
                                ' them.
                                pFeatureLayer = pGPUtils.FindMapLayer(layerName)
                                If Not pFeatureLayer Is Nothing Then
                                    pFeatureClass = pFeatureLayer.FeatureClass
                                    pDataset = pFeatureClass
                                    pDSWorkspace = pDataset.Workspace
                                    ' The workspace path of the layer's feature class becomes the
                                    ' data location, and DatasetName becomes the feature class
                                    ' alias.
                                    targetLocation = pDSWorkspace.PathName
                                    valueAttr.Value = pFeatureClass.AliasName
                                ElseIf warnings = "" Then
                                    warnings = "Layer " & layerName & " was not found in the map and will not be exported."
                                Else
                                    warnings = warnings & vbCrLf & "Layer " & layerName & " was not found in the map and will not be exported."
                                End If
                            ElseIf StrComp(identity, "TableName", CompareMethod.Text) = 0 Then
                                layerName = valueAttr.Value
                                pTable = pGPUtils.FindMapTable(layerName)
                                If Not pTable Is Nothing Then
                                    pDataset = pTable
                                    pDSWorkspace = pDataset.Workspace
                                    targetLocation = pDSWorkspace.PathName
                                    ' Tables take their BrowseName, since they are not given an
                                    ' alias here.
                                    valueAttr.Value = pDataset.BrowseName
                                ElseIf warnings = "" Then
                                    warnings = "Table " & layerName & " was not found in the map and will not be exported."
                                Else
                                    warnings = warnings & vbCrLf & "Table " & layerName & " was not found in the map and will not be exported."
                                End If
                            End If

                            ' Identity is removed from every processed element, resolved or not,
                            ' so the written file no longer carries it.
                            elementNode.Attributes.RemoveNamedItem("Identity")
                            dataLocationAttr = elementNode.Attributes.GetNamedItem("DataLocation")
                            ' Paths are compared in upper case, so two elements whose paths differ
                            ' only in case share one key. For example, paths P, p and Q give
                            ' Workspace1, Workspace1 and Workspace2.
                            If targetLocation <> "" Then
                                If workspaces.ContainsValue(UCase(targetLocation)) Then
                                    ' The table is keyed by workspace name, not by path, so both
                                    ' ContainsValue and the reverse lookup scan its values.
                                    hashKey = ReturnHashKeyForValue(workspaces, UCase(targetLocation))
                                    If Not hashKey Is Nothing Then
                                        ' DataLocation must already exist on the element; if it is
                                        ' missing, this assignment throws and the outer handler
                                        ' returns False.
                                        dataLocationAttr.Value = CStr(hashKey)
                                    End If
                                Else
                                    dataLocationAttr.Value = "Workspace" & CStr(workspaceIndex)
                                    workspaces.Add("Workspace" & CStr(workspaceIndex), UCase(targetLocation))
                                    workspaceIndex = workspaceIndex + 1
                                End If
                            Else
                                Try
                                    pNode = elementNode
                                    ' An element without the FN_HUCFIELD attribute throws here and
                                    ' is silently kept. A repeated value also throws on Add, so
                                    ' only the first element with that value is recorded.
                                    nodeName = elementNode.Attributes.GetNamedItem(FN_HUCFIELD).Value
                                    ' The XPath rebuilds the element's path through the XML
                                    ' manager and filters on its Name attribute. The node can then
                                    ' be found again after the walk, when removing it no longer
                                    ' changes elementNodes while that list is being read.
                                    xPath = "//" & pApProgMgr.XMLMgr.GetFullPath(pNode) & "[@Name='" & nodeName & "']"
                                    nodesToRemove.Add(nodeName, xPath)
                                Catch ex4 As Exception
                                End Try
                            End If

                            ' Field identities are rewritten only for elements resolved by TagName
                            ' whose FN_HUCFIELD value is Datasetdata, ignoring case. The field
                            ' nodes are the grandchild ELEMENT nodes.
                            If Not pApLayer Is Nothing Then
                                valueAttr = elementNode.Attributes.GetNamedItem(FN_HUCFIELD)
                                If StrComp(valueAttr.Value, "Datasetdata", CompareMethod.Text) = 0 Then
                                    fieldNodes = elementNode.SelectNodes("ELEMENT/ELEMENT")
                                    For j = 0 To fieldNodes.Count - 1
                                        fieldNode = fieldNodes.Item(j)
                                        If Not fieldNode Is Nothing Then
                                            fieldIdentityAttr = fieldNode.Attributes.GetNamedItem("Identity")
                                            If Not fieldIdentityAttr Is Nothing Then
                                                valueAttr = fieldNode.Attributes.GetNamedItem("IdentityValue")
                                                If Not valueAttr Is Nothing Then
                                                    fieldIdentity = fieldIdentityAttr.Value
                                                    ' A TagName field identity is switched to FieldName
                                                    ' even when no matching ApField is found; in that
                                                    ' case IdentityValue keeps the tag name.
                                                    If StrComp(fieldIdentity, "TagName", CompareMethod.Text) = 0 Then
                                                        fieldIdentityAttr.Value = "FieldName"
                                                        fieldTagName = valueAttr.Value
                                                        pApField = pApLayer.Fields.GetApFieldByTagName(fieldTagName)
                                                        If Not pApField Is Nothing Then
                                                            valueAttr.Value = pApField.AliasName
                                                        End If
                                                    ElseIf StrComp(fieldIdentity, "FieldName", CompareMethod.Text) = 0 Then
                                                        fieldName = valueAttr.Value
                                                        pApField = pApLayer.Fields.GetApFieldByName(fieldName)
                                                        If Not pApField Is Nothing Then
                                                            valueAttr.Value = pApField.AliasName
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Removal runs only after the walk; an XPath that no longer matches a node with a
            ' parent is skipped.
            For Each hucKey In nodesToRemove.Keys
                xPath = CStr(nodesToRemove(hucKey))
                removeNode = xmlDoc.SelectSingleNode(xPath)
                If Not removeNode Is Nothing AndAlso Not removeNode.ParentNode Is Nothing Then
                    removeNode.ParentNode.RemoveChild(removeNode)
                End If
            Next

            ' With no resolved workspace, nothing is written and False is returned. The message is
            ' appended to any text the caller passed in.
            If workspaces.Count = 0 Then
                If exMessage = "" Then
                    exMessage = "The source workspace cannot be defined for any of the layer(s)/table(s) defined in the control file."
                Else
                    exMessage = exMessage & vbCrLf & "The source workspace cannot be defined for any of the layer(s)/table(s) defined in the control file."
                End If
                Return False
            End If

            ' Each new WORKSPACE node is inserted before ROOT's first child, so adding them from
            ' the highest number down leaves them in order. With three workspaces, 3 is inserted,
            ' then 2 ahead of it, then 1, giving Workspace1, Workspace2, Workspace3. The paths
            ' written are the upper-cased ones from the table.
            For i = workspaces.Count - 1 To 0 Step -1
                targetLocation = CStr(workspaces("Workspace" & CStr(i + 1)))
                workspaceName = "Workspace" & CStr(i + 1)
                ' A failure stops the loop, and the output file is not written.
                If Not CreateWorkspaceNode(xmlDoc, workspaceName, targetLocation, exMessage) Then
                    Return False
                End If
            Next

            xmlDoc.PreserveWhitespace = True
            ' Encoding.Default is the machine's active code page, so the output encoding depends
            ' on the system running the export.
            xmlWriter = New XmlTextWriter(outControlFile, System.Text.Encoding.Default)
            xmlDoc.WriteTo(xmlWriter)
            xmlWriter.Flush()
            xmlWriter.Close()
            Return True
        Catch ex As Exception
            exMessage = ex.ToString
            Return False
        Finally
            ' Runs on every exit, success included, so a True result can still come back with
            ' warnings in exMessage.
            If warnings <> "" Then
                If exMessage = "" Then
                    exMessage = warnings
                Else
                    exMessage = exMessage & vbCrLf & warnings
                End If
            End If
            ' Releases the COM objects these variables reference when the function exits.
            If Not pWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
            If Not pDSWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDSWorkspace)
                pDSWorkspace = Nothing
            End If
            If Not pFeatureClass Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If
            If Not pTable Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
            xmlDoc = Nothing
            xmlWriter = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a WORKSPACE node for the given workspace path at the top of the ROOT node, unless one already exists.
    ''' </summary>
    ''' <param name="xmlDoc">Control file document</param>
    ''' <param name="workspaceName">Name of the workspace node</param>
    ''' <param name="workspacePath">Path of the workspace</param>
    ''' <param name="exMessage"></param>
    ''' <returns>False if an error occurred</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateWorkspaceNode(ByRef xmlDoc As XmlDocument, ByRef workspaceName As String, ByVal workspacePath As String, ByRef exMessage As String) As Boolean
        Dim pAttr As XmlNode
        Dim pElement As XmlNode
        Dim rootNode As XmlNode
        Dim workspaceNode As XmlNode
        Dim i As Long
        Dim workspaceNodes As XmlNodeList

        Try
            ' If ROOT is missing, InsertBefore below throws and the function returns False with
            ' the exception text.
            rootNode = xmlDoc.SelectSingleNode("//ROOT")
            workspaceNodes = xmlDoc.SelectNodes("//WORKSPACE")
            ' A workspace that is already present is detected by a case-sensitive substring match
            ' of the path against each WORKSPACE node's text; a match returns True without adding
            ' anything.
            For i = 0 To workspaceNodes.Count - 1
                workspaceNode = workspaceNodes.Item(i)
                If workspaceNode.InnerText.Contains(workspacePath) Then
                    Return True
                End If
            Next

            pElement = xmlDoc.CreateNode(XmlNodeType.Element, "WORKSPACE", Nothing)
            ' The node carries the workspace name in the FN_HUCFIELD attribute, the same value
            ' UpdateExportControlConfig writes into each element's DataLocation.
            pAttr = xmlDoc.CreateNode(XmlNodeType.Attribute, FN_HUCFIELD, Nothing)
            pAttr.Value = workspaceName
            pElement.Attributes.SetNamedItem(pAttr)
            ' Inserted as ROOT's first child, so callers that want ascending order must add the
            ' nodes in reverse.
            workspaceNode = rootNode.InsertBefore(pElement, rootNode.FirstChild)

            ' The child element is chosen by the path's extension, compared in upper case: .mdb
            ' gives ACCESS_DATABASE, .gdb gives GEODATABASE and .sde gives
            ' ENTERPRISE_SDE_GEODATABASE. Any other path, such as a plain folder, gets a WORKSPACE
            ' node with no child element.
            If UCase(workspacePath).EndsWith(".MDB") Then
                pAttr = xmlDoc.CreateNode(XmlNodeType.Attribute, "Database_Location", Nothing)
                pAttr.Value = workspacePath
                pElement = xmlDoc.CreateNode(XmlNodeType.Element, "ACCESS_DATABASE", Nothing)
                pElement.Attributes.SetNamedItem(pAttr)
                workspaceNode.AppendChild(pElement)
            ElseIf UCase(workspacePath).EndsWith(".GDB") Then
                pAttr = xmlDoc.CreateNode(XmlNodeType.Attribute, "Database_Location", Nothing)
                pAttr.Value = workspacePath
                pElement = xmlDoc.CreateNode(XmlNodeType.Element, "GEODATABASE", Nothing)
                pElement.Attributes.SetNamedItem(pAttr)
                workspaceNode.AppendChild(pElement)
            ElseIf UCase(workspacePath).EndsWith(".SDE") Then
                ' This branch stores the path under the Sde_Workspcace_File attribute instead of
                ' Database_Location.
                pAttr = xmlDoc.CreateNode(XmlNodeType.Attribute, "Sde_Workspcace_File", Nothing)
                pAttr.Value = workspacePath
                pElement = xmlDoc.CreateNode(XmlNodeType.Element, "ENTERPRISE_SDE_GEODATABASE", Nothing)
                pElement.Attributes.SetNamedItem(pAttr)
                workspaceNode.AppendChild(pElement)
            End If
            Return True
        Catch ex As Exception
            exMessage = ex.ToString
            Return False
        End Try
    End Function
#End Region

End Class
