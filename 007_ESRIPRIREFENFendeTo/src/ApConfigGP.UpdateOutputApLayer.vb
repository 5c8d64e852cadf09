' Works out where a geoprocessing output (feature class, table or raster) will be written and
' makes sure the target workspace, and for features the feature dataset, exists, creating it under
' the default-location rules when it is missing. Before any location work, the incoming ApLayer's
' field definitions are merged into the ApLayer already held in the configuration for the same
' tag, and that instance replaces the caller's reference. The resolved layer name, location and
' dataset are written back through UpdateApLayer and UpdateApLayerAndNode. For features and
' tables, unless CanCreate is 0 or 1, the output is then opened or created and its fields are
' checked or added according to each field's MustExist code. When no explicit path is given, the
' default location is a geodatabase named after the saved map document and placed in its folder;
' without a saved document, the current geoprocessing workspace is used instead.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApFramework


Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports System.Data.OleDb
Imports System.IO
Imports ESRI.ArcGIS.Framework
Imports Microsoft.Win32

Partial Public Class ApConfigGP
    Inherits ApConfig

#Region "GP "
    ''' <summary>
    ''' Returns True when the output location was resolved, or when the value is empty, and False
    ''' with a reason in exMessage otherwise. aplayer is ByRef and comes back as the configured
    ''' ApLayer for its tag whenever one exists. The object passed as spRef may have its default
    ''' resolutions and tolerances reset, and it is used to create feature datasets and workspaces.
    ''' </summary>
    Public Shared Function UpdateOutputApLayerWithData(ByRef apProgMgr As ApProgworkMgr, ByVal configNodeName As String, ByVal mapElementName As String, _
    ByVal gpValue As ESRI.ArcGIS.Geodatabase.IGPValue, ByRef aplayer As ApLayer, ByRef exMessage As String, Optional ByRef spRef As ISpatialReference = Nothing) As Boolean
        Dim pDocName As String, pVectorName As String, pPath As String, pDefaultPath As String, bIsInMxd As Boolean, dSolt As String, MapName As String
        Dim pParentPath As String, pRasterPath As String, pDsName As String, pDatasetName As String, pLayerName As String, pRasterDsName As String
        Dim iDefaultLocation As Integer
        Dim wsPath As String = "", wsname As String, pWorkSpace As IWorkspace
        Dim chnames() As String
        Dim flaginput As Boolean
        Dim flagFromInput As Boolean
        Dim flagNewRaster As Boolean
        Dim errMessage As String
        Dim pDataElement As IDataElement
        Dim pDataset As IDataset
        Dim pSpRef As ISpatialReferenceResolution, pSpRefTol As ISpatialReferenceTolerance
        Dim objFeatureDataset As IFeatureDataset
        Dim apFields As ApFields

        Dim pGPUtilities As IGPUtilities2
        Try
            ' An empty output parameter needs no location or dataset, so it counts as success and
            ' nothing is changed.
            If gpValue.IsEmpty() Then
                Return True
            End If

            ' This new GPUtilities instance is used for OpenDatasetFromLocation, Workspace, Exists
            ' and OpenTableFromString. Data elements, and some workspace reads, go through the
            ' shared m_gpUtilities instead.
            pGPUtilities = New GPUtilities
            ' Looks up the ApLayer already configured under this node and map element with the
            ' same TagName. When there is none, the incoming layer itself becomes the target, so
            ' the merge below runs against its own fields.
            Dim ExistingApLayer As ApLayer = GetApLayer(apProgMgr, configNodeName, mapElementName, aplayer.TagName, "", True)
            If ExistingApLayer Is Nothing Then ExistingApLayer = aplayer
            'Add any new fields from the aplayer to the existing one
            ExistingApLayer.CanCreate = aplayer.CanCreate

            'Update the definitions of the existing one with those of the current ApLayer
            For Each apFieldNew As ApField In aplayer.Fields.Values
                ' Fields matched by TagName take the incoming MustExist value. Unmatched fields
                ' are added by reference, keyed by TagName, so both layers then share that ApField
                ' object.
                Dim apField As ApField = ExistingApLayer.Fields.GetApFieldByTagName(apFieldNew.TagName)
                If apField Is Nothing Then 'Add the new field to ExistingApLayer
                    apField = apFieldNew
                    ExistingApLayer.Fields.Add(apFieldNew, apFieldNew.TagName)
                End If
                ' apField can't be Nothing at this point, so every incoming field's MustExist is
                ' copied, including fields that were just added.
                If apField IsNot Nothing Then
                    apField.MustExist = apFieldNew.MustExist
                End If
            Next

            ' From here on, aplayer and ExistingApLayer are the same object, and because the
            ' parameter is ByRef the caller receives the configured instance.
            aplayer = ExistingApLayer

            ' The feature class branch. `Or` evaluates both TypeOf tests. The raster test further
            ' down is a separate If, not part of this ElseIf chain.
            If TypeOf gpValue Is IGPFeatureLayer Or TypeOf gpValue Is IDEFeatureClass Then
                ' Text containing a backslash is treated as a full path to the output. Text
                ' without one is treated as a bare name placed in the configured vector location
                ' (see the Else branch).
                If gpValue.GetAsText.Contains("\") Then
                    Try
                        ' CreateDataElement throws, or gives Nothing, when the path can't be
                        ' resolved, for example when its geodatabase or feature dataset doesn't
                        ' exist yet. That case falls through to building the location by hand.
                        pDataElement = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPFeatureLayerTypeClass, "")
                    Catch ex As Exception
                        pDataElement = Nothing
                    End Try
                    ' The path is expected to read <folder>\<geodatabase>\<feature
                    ' dataset>\<feature class>. A path with fewer than four parts makes the index
                    ' arithmetic below throw, which ends up in the outer Catch.
                    If pDataElement Is Nothing Then
                        pDocName = gpValue.GetAsText
                        chnames = pDocName.Split(CChar("\"))
                        ' Trims the last segment and its backslash. For
                        ' "C:\data\proj.gdb\Hydro\Catchment" this leaves wsname =
                        ' "C:\data\proj.gdb\Hydro", the feature dataset path used in error
                        ' messages.
                        pDocName = pDocName.Substring(0, pDocName.Length - chnames(chnames.Length - 1).Length - 1)
                        wsname = pDocName 'the workspace name
                        ' Trims one more segment, giving the geodatabase path. In the example this
                        ' is "C:\data\proj.gdb", the path that is opened as a vector workspace.
                        pDocName = pDocName.Substring(0, pDocName.Length - chnames(chnames.Length - 2).Length - 1) 'the parent dataset...
                        pWorkSpace = ApConfigWork.apProgMgr.pUtils.OpenVectorWorkSpace(pDocName, 0)
                        ' The folder that holds the geodatabase, "C:\data" in the example. It is
                        ' needed if the geodatabase has to be created.
                        pParentPath = pDocName.Substring(0, pDocName.Length - chnames(chnames.Length - 3).Length - 1)

                        ' Both casts accept Nothing, so the null check can follow them. Without a
                        ' spatial reference no feature dataset can be created, so the method stops
                        ' there.
                        pSpRef = CType(spRef, ISpatialReferenceResolution)
                        pSpRefTol = CType(spRef, ISpatialReferenceTolerance)
                        If spRef Is Nothing Then
                            exMessage = "The spatial reference is not set for the input(s)."
                            Return False
                        End If
                        ' These calls change the spatial reference object supplied by the caller,
                        ' resetting its XY, M and Z resolutions and tolerances to their defaults
                        ' before it is used to create datasets.
                        pSpRef.SetDefaultXYResolution()
                        pSpRef.SetDefaultMResolution()
                        pSpRef.SetDefaultZResolution()

                        pSpRefTol.SetDefaultMTolerance()
                        pSpRefTol.SetDefaultXYTolerance()
                        pSpRefTol.SetDefaultZTolerance()
                        'Check for vector location
                        If pWorkSpace Is Nothing Then
                            ' Only when the geodatabase itself can't be opened is the configured
                            ' vector location resolved. The result decides whether the missing
                            ' geodatabase may be created.
                            pVectorName = apProgMgr.GetVectorLocation((configNodeName), mapElementName)
                            If pVectorName.Contains(K_DefaultLocation) Then
                                bIsInMxd = False
                                If ApProgMgrInMap IsNot Nothing Then
                                    bIsInMxd = apProgMgr.pUtils.IsDocumentSaved(ApProgMgrInMap.pApp, "", "", True)
                                    If bIsInMxd Then
                                        pPath = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                        If pPath.EndsWith("\") Then pPath = pPath.Substring(0, pPath.Length - 1)
                                        MapName = apProgMgr.pUtils.GetMxdName(apProgMgr.pApp)
                                        ' Strips ".mxd" case-insensitively. "Basin.mxd" gives
                                        ' "Basin", so the default becomes "Basin.mdb" or
                                        ' "Basin.gdb".
                                        If MapName.ToLower.EndsWith(".mxd") Then MapName = MapName.Substring(0, Len(MapName) - 4)
                                        ' A location type of 0 selects a personal geodatabase
                                        ' (.mdb). Any other value selects a file geodatabase
                                        ' (.gdb).
                                        iDefaultLocation = apProgMgr.GetLocationType(configNodeName, 0)
                                        If iDefaultLocation = 0 Then
                                            dSolt = ".mdb"
                                        Else
                                            dSolt = ".gdb"
                                        End If
                                        pDefaultPath = MapName & dSolt
                                        pVectorName = pPath & "\" & pDefaultPath
                                    End If
                                End If
                                ' With no map manager or no saved document, the current
                                ' geoprocessing workspace stands in for the default. A plain
                                ' folder workspace is rejected because feature classes need a
                                ' geodatabase.
                                If Not bIsInMxd Then
                                    pVectorName = m_gpUtilities.Workspace 'it is set but not to default location
                                    pWorkSpace = apProgMgr.pUtils.OpenVectorWorkSpace(pVectorName, 0)
                                    If Not pWorkSpace Is Nothing Then
                                        If pWorkSpace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Then
                                            exMessage = "The default vector location (" & pVectorName & ") cannot be a directory. Modify the current geoprocessing workspace or set the Arc Hydro target locations."
                                            Return False
                                        End If
                                    End If
                                End If
                            End If
                            ' The missing geodatabase is created only when its path equals the
                            ' resolved default vector location. Any other missing path is reported
                            ' as nonexistent, so an arbitrary typed path never causes a
                            ' geodatabase to be created.
                            If pDocName = pVectorName Then
                                ' Creates the geodatabase named by the third segment from the end
                                ' (for example "proj.gdb") inside pParentPath, then retries the
                                ' data element against the new workspace.
                                pWorkSpace = CreateTargetVectorWorkspace(apProgMgr, chnames(chnames.Length - 3), pParentPath, mapElementName, spRef)
                                If pWorkSpace Is Nothing Then
                                    exMessage = "Cannot create output path location " & wsname & "."
                                    Return False
                                End If
                                Try
                                    pDataElement = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPFeatureLayerTypeClass, "")
                                Catch ex As Exception
                                    pDataElement = Nothing
                                End Try
                            Else 'if it is an acceptable workspace that is not the default geodatabase
                                exMessage = "Output path location " & wsname & " does not exist."
                                Return False
                            End If
                        Else 'Workspace exists
                            Dim pFeatDs As IDataset
                            pDsName = chnames(chnames.Length - 2)
                            ' The geodatabase exists, so the feature dataset named by the
                            ' second-last segment ("Hydro" in the example) is looked for inside
                            ' it.
                            pFeatDs = ApConfigWork.apProgMgr.pUtils.GetDatasetByName(ESRI.PRIREFEN.ApFramework.enumDataSetOpenType.FeatureDataset, pDocName, pDsName, pDsName, esriDatasetType.esriDTFeatureDataset, pWorkSpace)
                            If pFeatDs Is Nothing Then
                                ' Only a missing feature dataset is created, using the caller's
                                ' spatial reference. When the dataset already exists, pDataElement
                                ' keeps its earlier Nothing and the check below reports the
                                ' parameter as incorrect.
                                Dim pFeaWorkspace As IFeatureWorkspace = pWorkSpace
                                Try
                                    objFeatureDataset = pFeaWorkspace.CreateFeatureDataset(pDsName, spRef)
                                Catch ex As Exception
                                    exMessage = ex.Message
                                End Try
                                ' A creation exception leaves objFeatureDataset as Nothing, and
                                ' its message is kept in front of the "does not exist" text.
                                If objFeatureDataset Is Nothing Then
                                    If exMessage <> "" Then
                                        exMessage = exMessage & vbCrLf & "Output path location " & wsname & " does not exist."
                                    Else
                                        exMessage = "Output path location " & wsname & " does not exist."
                                    End If
                                    Return False
                                End If
                                Try
                                    pDataElement = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPFeatureLayerTypeClass, "")
                                Catch ex As Exception
                                    pDataElement = Nothing
                                End Try
                            End If
                        End If
                    End If
                    ' This is reached after every full-path case. Any route that still has no data
                    ' element ends here with a message naming the parameter text.
                    If pDataElement Is Nothing Then
                        exMessage = "Incorrect output parameter " & gpValue.GetAsText & "."
                        Return False
                    End If
                    ' When the element's parent opens as a feature dataset, the dataset name is
                    ' kept and the location becomes the workspace path, so the ApLayer records
                    ' geodatabase and dataset separately. Otherwise pDatasetName is left unset.
                    pDocName = pDataElement.GetPath
                    pDataset = pGPUtilities.OpenDatasetFromLocation(pDataElement.GetPath)
                    If TypeOf pDataset Is IFeatureDataset Then
                        Dim DataSet As IFeatureDataset = CType(pDataset, IFeatureDataset)
                        pDatasetName = DataSet.Name
                        pDocName = pDataset.Workspace.PathName
                    End If
                    pLayerName = pDataElement.Name
                Else
                    ' Bare-name branch: the output goes into the vector location configured for
                    ' this node and map element, resolved and created here if needed.
                    pDocName = apProgMgr.GetVectorLocation((configNodeName), mapElementName)
                    ' With the default marker and a saved document, the default geodatabase is
                    ' created next to the document. SetVectorLocation then records the real
                    ' workspace path, so later calls find an explicit location.
                    If pDocName.Contains(K_DefaultLocation) Then
                        bIsInMxd = False
                        If ApProgMgrInMap IsNot Nothing Then
                            bIsInMxd = apProgMgr.pUtils.IsDocumentSaved(ApProgMgrInMap.pApp, "", "", True)
                            If bIsInMxd Then
                                pPath = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                If pPath.EndsWith("\") Then pPath = pPath.Substring(0, pPath.Length - 1)
                                MapName = apProgMgr.pUtils.GetMxdName(apProgMgr.pApp)
                                If MapName.ToLower.EndsWith(".mxd") Then MapName = MapName.Substring(0, Len(MapName) - 4)
                                iDefaultLocation = apProgMgr.GetLocationType(configNodeName, 0)
                                If iDefaultLocation = 0 Then
                                    dSolt = ".mdb"
                                Else
                                    dSolt = ".gdb"
                                End If
                                pDefaultPath = MapName & dSolt
                                pWorkSpace = CreateTargetVectorWorkspace(apProgMgr, pDefaultPath, pPath, mapElementName, spRef)
                                If Not pWorkSpace Is Nothing Then
                                    pDocName = pWorkSpace.PathName
                                    ' The result of SetVectorLocation is kept in flaginput and not
                                    ' checked, so the path stays in pDocName even if it wasn't
                                    ' recorded.
                                    flaginput = apProgMgr.SetVectorLocation(configNodeName, pDocName, mapElementName)
                                Else
                                    exMessage = "Could not create default vector location " & pPath & "\" & pDefaultPath & "."
                                    Return False
                                End If
                            End If
                        End If
                        ' Without a saved document the geoprocessing workspace is used. A folder
                        ' workspace is rejected, and an existing geodatabase is passed through
                        ' CreateTargetVectorWorkspace as its folder plus leaf name.
                        If Not bIsInMxd Then
                            pDocName = pGPUtilities.Workspace 'it is set but not to default location
                            pWorkSpace = apProgMgr.pUtils.OpenVectorWorkSpace(pDocName, 0)
                            If Not pWorkSpace Is Nothing Then
                                If pWorkSpace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Then
                                    exMessage = "The default vector location (" & pDocName & ") cannot be a directory. Modify the current geoprocessing workspace or set the Arc Hydro target locations."
                                    Return False
                                End If
                                ' A trailing backslash is removed first so that the split's last
                                ' element is the workspace name and not an empty string.
                                If pDocName.EndsWith("\") Then pDocName = pDocName.Substring(0, pDocName.Length - 1)
                                chnames = pDocName.Split(CChar("\"))

                                ' For "D:\work\out.gdb" this gives parent "D:\work" and leaf
                                ' "out.gdb", the two arguments CreateTargetVectorWorkspace
                                ' expects.
                                pParentPath = pDocName.Substring(0, pDocName.Length - chnames(chnames.Length - 1).Length - 1)
                                pDefaultPath = chnames(chnames.Length - 1)
                                pWorkSpace = CreateTargetVectorWorkspace(apProgMgr, pDefaultPath, pParentPath, mapElementName, spRef)
                                If pWorkSpace Is Nothing Then
                                    exMessage = "Cannot create default vector location " & pDocName & "."
                                    Return False
                                End If
                            End If
                        End If
                    Else
                        ' An explicit configured location is split the same way and passed to
                        ' CreateTargetVectorWorkspace. Failure to get a workspace back ends the
                        ' method.
                        If pDocName.EndsWith("\") Then pDocName = pDocName.Substring(0, pDocName.Length - 1)
                        chnames = pDocName.Split(CChar("\"))

                        pParentPath = pDocName.Substring(0, pDocName.Length - chnames(chnames.Length - 1).Length - 1)
                        pDefaultPath = chnames(chnames.Length - 1)
                        pWorkSpace = CreateTargetVectorWorkspace(apProgMgr, pDefaultPath, pParentPath, mapElementName, spRef)
                        If pWorkSpace Is Nothing Then
                            exMessage = "Cannot create default vector location " & pDocName & "."
                            Return False
                        End If
                    End If
                    ' In the bare-name case the feature dataset is named after the map element and
                    ' the layer after the parameter text.
                    pDatasetName = mapElementName
                    pLayerName = gpValue.GetAsText
                End If

                ' Records the layer name, location and dataset both on the ApLayer and in the
                ' configuration node before anything is opened or created.
                UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, pLayerName, pLayerName, pDocName, pDatasetName)
                ' A CanCreate of 0 or 1 stops here with only the names and location recorded. Any
                ' other value goes on to open the feature class, or to create it when it is
                ' absent.
                If aplayer.CanCreate = 1 Or aplayer.CanCreate = 0 Then
                    Return True
                End If
                'Load the feature class
                Try
                    Dim aplloc As String
                    ' Builds <TargetLocation>\<TargetDataset>\<Name>, or <TargetLocation>\<Name>
                    ' when there is no dataset. These values were just set by
                    ' UpdateApLayerAndNode.
                    If aplayer.TargetDataset <> "" Then
                        aplloc = aplayer.TargetLocation & "\" & aplayer.TargetDataset
                    Else
                        aplloc = aplayer.TargetLocation
                    End If
                    ' A missing feature class raises an error here that is treated as "not
                    ' present". pDataset stays Nothing and creation follows.
                    pDataset = pGPUtilities.OpenDatasetFromLocation(aplloc & "\" & aplayer.Name)
                Catch ex As Exception
                    pDataset = Nothing 'was not present in ws 
                End Try

                Dim pFeatureClass As IFeatureClass
                If Not pDataset Is Nothing Then
                    ' An implicit conversion of the opened dataset to IFeatureClass.
                    pFeatureClass = pDataset
                ElseIf TypeOf gpValue Is IGPRasterCatalogLayer Or TypeOf gpValue Is IDERasterCatalog Then
                    'try to create the feature class as specified in the feature class
                    pFeatureClass = CreateRasterCatalogGP(aplayer, exMessage)
                Else
                    ' Creates the feature class from the ApLayer definition with the caller's
                    ' spatial reference. On failure exMessage carries the reason and the method
                    ' returns False.
                    pFeatureClass = CreateFeatureClassGP(aplayer, exMessage, spRef)
                End If

                If pFeatureClass Is Nothing Then
                    Return False
                End If
                ' The feature class is wrapped in a new, unnamed-map FeatureLayer named after the
                ' ApLayer. It is stored on aplayer.pLayer for later use and is not added to any
                ' map here.
                Dim pFLayer As IFeatureLayer = New FeatureLayer
                pFLayer.FeatureClass = pFeatureClass
                pFLayer.Name = aplayer.Name
                aplayer.pLayer = pFLayer

                ' aplayer was replaced by ExistingApLayer earlier, so apFields is
                ' ExistingApLayer's own field collection.
                apFields = aplayer.Fields
                Dim apFieldNew As ApField, apField As ApField
                ' Every Required field is promoted to MustExist 3, meaning it is added when
                ' missing. The merge below leaves Required fields alone, so this promotion stands.
                For Each apField In ExistingApLayer.Fields.Values
                    If apField.Required Then apField.MustExist = 3
                Next

                For Each apFieldNew In apFields.Values
                    apField = ExistingApLayer.Fields.GetApFieldByTagName(apFieldNew.TagName)
                    If apField Is Nothing Then
                        apField = apFieldNew
                        ExistingApLayer.Fields.Add(apFieldNew, apFieldNew.TagName)
                    Else
                        ' Only non-required fields take MustExist from the matching definition.
                        ' Required ones keep the 3 set just above.
                        If apField.Required = False Then
                            apField.MustExist = apFieldNew.MustExist
                        End If
                    End If
                Next

                'Add required fields
                For Each apFieldNew In ExistingApLayer.Fields.Values
                    ' MustExist 1 or 2 only reports a missing field; FindField gives -1 when the
                    ' name is absent. Messages pile up in exMessage, but the method still returns
                    ' True.
                    If apFieldNew.MustExist = 2 OrElse apFieldNew.MustExist = 1 Then
                        If pFeatureClass.FindField(apFieldNew.Name) = -1 Then
                            exMessage = exMessage & vbCrLf & apFieldNew.Name & " does not exist for " & ExistingApLayer.TagName & "!"
                        End If
                    End If
                    ' MustExist 3 adds the field from the ApLayer definition. A failed add appends
                    ' AddFieldAO's error and processing of the other fields continues.
                    If apFieldNew.MustExist = 3 Then
                        If pFeatureClass.FindField(apFieldNew.Name) = -1 Then
                            If AddFieldAO(pFeatureClass, ExistingApLayer, apFieldNew.TagName, errMessage) = False Then
                                exMessage = exMessage & vbCrLf & errMessage
                            End If
                        End If
                    End If
                Next
            ElseIf TypeOf gpValue Is IGPTableView Or TypeOf gpValue Is IDETable Then
                ' The table branch follows the same full-path / bare-name split as features, but
                ' with no feature dataset level: the table's parent must be the workspace itself.
                If gpValue.GetAsText.Contains("\") Then
                    Try
                        pDataElement = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPTableViewTypeClass, "")
                    Catch ex As Exception
                        pDataElement = Nothing
                    End Try
                    If pDataElement Is Nothing Then
                        pDocName = gpValue.GetAsText
                        chnames = pDocName.Split(CChar("\"))
                        ' For "C:\data\proj.gdb\Gauges" the workspace path becomes
                        ' "C:\data\proj.gdb".
                        pDocName = pDocName.Substring(0, pDocName.Length - chnames(chnames.Length - 1).Length - 1)
                        pWorkSpace = apProgMgr.pUtils.OpenVectorWorkSpace(pDocName, 0)

                        'Check for vector location
                        If pWorkSpace Is Nothing Then
                            pVectorName = apProgMgr.GetVectorLocation((configNodeName), mapElementName)
                            If pVectorName.Contains(K_DefaultLocation) Then
                                bIsInMxd = False
                                If ApProgMgrInMap IsNot Nothing Then
                                    bIsInMxd = apProgMgr.pUtils.IsDocumentSaved(ApProgMgrInMap.pApp, "", "", True)
                                    If bIsInMxd Then
                                        pPath = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                        If pPath.EndsWith("\") Then pPath = pPath.Substring(0, pPath.Length - 1)
                                        MapName = apProgMgr.pUtils.GetMxdName(apProgMgr.pApp)
                                        If MapName.ToLower.EndsWith(".mxd") Then MapName = MapName.Substring(0, Len(MapName) - 4)
                                        iDefaultLocation = apProgMgr.GetLocationType(configNodeName, 0)
                                        If iDefaultLocation = 0 Then
                                            dSolt = ".mdb"
                                        Else
                                            dSolt = ".gdb"
                                        End If
                                        pDefaultPath = MapName & dSolt
                                        pVectorName = pPath & "\" & pDefaultPath
                                    End If
                                End If
                                If Not bIsInMxd Then
                                    pVectorName = m_gpUtilities.Workspace 'it is set but not to default location
                                    pWorkSpace = apProgMgr.pUtils.OpenVectorWorkSpace(pVectorName, 0)
                                    If Not pWorkSpace Is Nothing Then
                                        If pWorkSpace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Then
                                            exMessage = "The default vector location (" & pVectorName & ") cannot be a directory. Modify the current geoprocessing workspace or set the Arc Hydro target locations."
                                            Return False
                                        End If
                                    End If
                                End If
                            End If

                            ' The workspace is created only when the table's parent equals the
                            ' resolved default location. It is built from pPath and pDefaultPath,
                            ' the document folder and file name computed in the saved-document
                            ' branch above.
                            If pDocName = pVectorName Then
                                pWorkSpace = CreateTargetVectorWorkspace(apProgMgr, pDefaultPath, pPath, "", spRef)
                                If pWorkSpace Is Nothing Then
                                    exMessage = "Cannot create output path location " & pDocName & "."
                                    Return False
                                End If
                                Try
                                    pDataElement = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPTableViewTypeClass, "")
                                Catch ex As Exception
                                    pDataElement = Nothing
                                End Try
                            Else 'if it is an acceptable workspace that is not the default geodatabase
                                exMessage = "Output path location " & pDocName & " does not exist."
                                Return False
                            End If
                        End If
                    End If
                    If pDataElement Is Nothing Then
                        exMessage = "Incorrect output parameter " & gpValue.GetAsText & "."
                        Return False
                    End If
                    pDocName = pDataElement.GetPath
                    pLayerName = pDataElement.Name
                Else
                    ' Bare-name table: the configured vector location is opened first, and default
                    ' resolution happens only when it can't be opened.
                    pDocName = apProgMgr.GetVectorLocation((configNodeName), mapElementName)
                    pVectorName = pDocName
                    pLayerName = gpValue.GetAsText
                    pWorkSpace = apProgMgr.pUtils.OpenVectorWorkSpace(pDocName, 0)
                    If pWorkSpace Is Nothing Then
                        ' Unlike the feature branch, the default geodatabase is created here as
                        ' soon as its path is worked out, and SetVectorLocation records it for the
                        ' node.
                        If pVectorName.Contains(K_DefaultLocation) Then
                            bIsInMxd = False
                            If ApProgMgrInMap IsNot Nothing Then
                                bIsInMxd = apProgMgr.pUtils.IsDocumentSaved(ApProgMgrInMap.pApp, "", "", True)
                                If bIsInMxd Then
                                    pPath = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                    If pPath.EndsWith("\") Then pPath = pPath.Substring(0, pPath.Length - 1)
                                    MapName = apProgMgr.pUtils.GetMxdName(apProgMgr.pApp)
                                    If MapName.ToLower.EndsWith(".mxd") Then MapName = MapName.Substring(0, Len(MapName) - 4)
                                    iDefaultLocation = apProgMgr.GetLocationType(configNodeName, 0)
                                    If iDefaultLocation = 0 Then
                                        dSolt = ".mdb"
                                    Else
                                        dSolt = ".gdb"
                                    End If
                                    pDefaultPath = MapName & dSolt
                                    pVectorName = pPath & "\" & pDefaultPath
                                    pDocName = pVectorName
                                    pWorkSpace = CreateTargetVectorWorkspace(apProgMgr, pDefaultPath, pPath, "", spRef)
                                    If Not pWorkSpace Is Nothing Then
                                        pDocName = pWorkSpace.PathName
                                        flaginput = apProgMgr.SetVectorLocation(configNodeName, pDocName, mapElementName)
                                    Else
                                        exMessage = "Could not create default vector location " & pPath & "\" & pDefaultPath & "."
                                        Return False
                                    End If
                                End If
                            End If
                            ' Without a saved document, pDocName becomes the geoprocessing
                            ' workspace. A folder workspace is rejected, but a workspace that
                            ' fails to open is not reported at this point.
                            If Not bIsInMxd Then
                                pVectorName = m_gpUtilities.Workspace 'it is set but not to default location
                                pDocName = pVectorName
                                pWorkSpace = apProgMgr.pUtils.OpenVectorWorkSpace(pVectorName, 0)
                                If Not pWorkSpace Is Nothing Then
                                    If pWorkSpace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Then
                                        exMessage = "The default vector location (" & pVectorName & ") cannot be a directory. Modify the current geoprocessing workspace or set the Arc Hydro target locations."
                                        Return False
                                    End If
                                End If
                            End If
                        End If
                    Else 'workspace exists
                        ' The configured location opened. It is reopened with any trailing
                        ' backslash removed, and only if that fails is it created from its parent
                        ' folder and leaf name, with no spatial reference.
                        pDocName = pVectorName
                        If pDocName.EndsWith("\") Then pDocName = pDocName.Substring(0, pDocName.Length - 1)
                        pWorkSpace = apProgMgr.pUtils.OpenVectorWorkSpace(pDocName, 0)
                        If pWorkSpace Is Nothing Then
                            chnames = pDocName.Split(CChar("\"))

                            pParentPath = pDocName.Substring(0, pDocName.Length - chnames(chnames.Length - 1).Length - 1)
                            pDefaultPath = chnames(chnames.Length - 1)

                            pWorkSpace = CreateTargetVectorWorkspace(apProgMgr, pDefaultPath, pParentPath, "", Nothing)
                        End If
                        If pWorkSpace Is Nothing Then
                            exMessage = "Cannot create default vector location " & pDocName & "."
                            Return False
                        End If
                    End If
                End If
                'Update aplayer before updating the node (node is using aplayer information)
                UpdateApLayer(apProgMgr, aplayer, pLayerName, pLayerName, pDocName, "")
                UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, pLayerName, pLayerName, pDocName, "")
                If aplayer.CanCreate = 1 Or aplayer.CanCreate = 0 Then
                    Return True
                End If
                'Load the tableview
                Dim pTable As ITable
                ' Exists checks the parameter itself. The table is then opened from
                ' <TargetLocation>\<Name> as updated above, or created from the ApLayer definition
                ' when it is absent.
                If pGPUtilities.Exists(gpValue) Then
                    pTable = pGPUtilities.OpenTableFromString(aplayer.TargetLocation & "\" & aplayer.Name)
                Else
                    'try to create the table as specified in the aplayer
                    pTable = CreateTableGP(aplayer, exMessage)
                End If
                If pTable Is Nothing Then
                    Return False
                End If
                aplayer.pTable = pTable

                apFields = aplayer.Fields
                ' Copies the resolved location and name onto ExistingApLayer. aplayer refers to
                ' the same object at this point.
                ExistingApLayer.TargetLocation = aplayer.TargetLocation
                ExistingApLayer.Name = aplayer.Name
                Dim apField As ApField
                ' Same field rules as for feature classes: Required fields become MustExist 3,
                ' non-required fields take the matched definition, codes 1 and 2 only report a
                ' missing field, and 3 adds it.
                For Each apField In ExistingApLayer.Fields.Values
                    If apField.Required Then apField.MustExist = 3
                Next

                For Each apFieldNew As ApField In apFields.Values
                    apField = ExistingApLayer.Fields.GetApFieldByTagName(apFieldNew.TagName)
                    If apField Is Nothing Then
                        apField = apFieldNew
                        ExistingApLayer.Fields.Add(apFieldNew, apFieldNew.TagName)
                    Else
                        If apField.Required = False Then
                            apField.MustExist = apFieldNew.MustExist
                        End If
                    End If
                Next

                For Each apFieldNew As ApField In ExistingApLayer.Fields.Values
                    If apFieldNew.MustExist = 2 OrElse apFieldNew.MustExist = 1 Then
                        If pTable.FindField(apFieldNew.Name) = -1 Then
                            exMessage = exMessage & vbCrLf & apFieldNew.Name & " does not exist for " & ExistingApLayer.TagName & "!"
                        End If
                    End If

                    If apFieldNew.MustExist = 3 Then
                        If pTable.FindField(apFieldNew.Name) = -1 Then
                            If AddFieldAO(pTable, ExistingApLayer, apFieldNew.TagName, errMessage) = False Then
                                exMessage = exMessage & vbCrLf & errMessage
                            End If
                        End If
                    End If
                Next
            End If
            'Raster
            If TypeOf gpValue Is IGPRasterLayer Or TypeOf gpValue Is IDERasterDataset Then
                ' Raster outputs. This If is evaluated separately from the feature/table chain
                ' above. A full path goes through the data element; a bare name goes into the
                ' configured raster location.
                If gpValue.GetAsText.Contains("\") Then
                    Try
                        pDataElement = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPRasterLayerTypeClass, "")
                    Catch ex As Exception
                        pDataElement = Nothing
                    End Try
                    If pDataElement Is Nothing Then
                        pDocName = gpValue.GetAsText
                        chnames = pDocName.Split(CChar("\"))
                        ' For "C:\rasters\dem\fil" the workspace candidate is "C:\rasters\dem". A
                        ' path ending in .gdb is opened as a file geodatabase, anything else as a
                        ' folder raster workspace.
                        pDocName = pDocName.Substring(0, pDocName.Length - chnames(chnames.Length - 1).Length - 1)
                        wsname = pDocName
                        If pDocName.ToLower.EndsWith(".gdb") Then
                            pWorkSpace = apProgMgr.pUtils.Try2OpenFileGDB(wsname, 0)
                        Else
                            pWorkSpace = apProgMgr.pUtils.OpenRasterWorkspace(wsname)
                        End If

                        'if pWorkSpace is Nothing then should still check if the parent directory is the one specified in that case should create a raster WS the default one
                        If pWorkSpace Is Nothing Then
                            ' For a folder path, the level above the workspace ("C:\rasters") is
                            ' opened. The workspace folder's own name ("dem") is kept in pDsName
                            ' and compared with the map element later.
                            If Not pDocName.ToLower.EndsWith(".gdb") Then
                                pDocName = pDocName.Substring(0, pDocName.Length - chnames(chnames.Length - 2).Length - 1)
                                pWorkSpace = apProgMgr.pUtils.OpenRasterWorkspace(pDocName)
                                pDsName = chnames(chnames.Length - 2)
                                If pWorkSpace Is Nothing Then
                                    ' The parent folder is also missing. The workspace is created
                                    ' only when the parent equals the configured raster location;
                                    ' otherwise the path is reported as nonexistent.
                                    If pDocName = apProgMgr.GetRasterLocation((configNodeName), mapElementName) Then
                                        pWorkSpace = apProgMgr.pUtils.CreateRasterWorkspace(wsname, flagFromInput)
                                        If pWorkSpace Is Nothing Then
                                            exMessage = "Cannot create output path location " & wsname & "."
                                            Return False
                                        End If
                                    Else
                                        exMessage = "Output path location " & wsname & " does not exist."
                                        Return False
                                    End If
                                Else
                                    Dim pDefaultLoc As String = apProgMgr.GetRasterLocation((configNodeName), mapElementName)
                                    If pDefaultLoc.EndsWith("\") Then pDefaultLoc = pDefaultLoc.Substring(0, Len(pDefaultLoc) - 1)
                                    ' When the raster location is still the default marker, this
                                    ' existing parent folder is recorded as the raster location
                                    ' and read back, so the comparison below succeeds.
                                    If pDefaultLoc.Contains(K_DefaultLocation) Then
                                        flaginput = apProgMgr.SetRasterLocation(configNodeName, pDocName, mapElementName)
                                        pDefaultLoc = apProgMgr.GetRasterLocation((configNodeName), mapElementName)
                                    End If
                                    ' Case- and whitespace-insensitive comparison. The folder
                                    ' workspace is created only inside the raster location and
                                    ' only when its name matches the map element, for example
                                    ' "C:\rasters\Fdr" for map element "Fdr".
                                    If Trim(UCase(pDefaultLoc)) = Trim(UCase(pDocName)) Then
                                        If Trim(UCase(pDsName)) = Trim(UCase(mapElementName)) Then
                                            'workspace is it create the default raster one
                                            pWorkSpace = apProgMgr.pUtils.CreateRasterWorkspace(wsname, flagFromInput)
                                        Else
                                            exMessage = "Output path location " & wsname & " does not exist."
                                            Return False

                                        End If

                                    Else
                                        ' The parent folder opened in this branch, so a parent
                                        ' other than the raster location always ends here with an
                                        ' error.
                                        If pWorkSpace IsNot Nothing Then
                                            exMessage = "Output path location " & wsname & " does not exist and is different from the default raster location."
                                            Return False

                                        End If
                                    End If
                                End If
                            Else
                                ' File geodatabase path: when it equals the configured raster
                                ' location, it is opened or created from its parent folder and its
                                ' name (for example "C:\r" and "out.gdb").
                                Dim pDefaultLoc As String = apProgMgr.GetRasterLocation((configNodeName), mapElementName)
                                If pDefaultLoc.EndsWith("\") Then pDefaultLoc = pDefaultLoc.Substring(0, Len(pDefaultLoc) - 1)
                                If pDocName = pDefaultLoc Then
                                    pWorkSpace = apProgMgr.pUtils.Try2OpenOrCreateFileGDB(wsname.Substring(0, wsname.Length - chnames(chnames.Length - 2).Length - 1), chnames(chnames.Length - 2), apProgMgr.pApp.hWnd, flagFromInput, Nothing, True)
                                    If Not pWorkSpace Is Nothing Then
                                    Else
                                        exMessage = "Cannot create output path location " & wsname & "."
                                        Return False
                                    End If
                                Else
                                    If pDefaultLoc.Contains(K_DefaultLocation) Then
                                        bIsInMxd = False
                                        If ApProgMgrInMap IsNot Nothing Then
                                            bIsInMxd = apProgMgr.pUtils.IsDocumentSaved(ApProgMgrInMap.pApp, "", "", True)
                                            If bIsInMxd Then
                                                pPath = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                                If pPath.EndsWith("\") Then pPath = pPath.Substring(0, pPath.Length - 1)
                                                MapName = apProgMgr.pUtils.GetMxdName(apProgMgr.pApp)
                                                If MapName.ToLower.EndsWith(".mxd") Then MapName = MapName.Substring(0, Len(MapName) - 4)
                                                iDefaultLocation = apProgMgr.GetLocationType(configNodeName, 1)
                                                If iDefaultLocation = 1 Then
                                                    dSolt = ".gdb"
                                                    pDefaultPath = MapName & dSolt
                                                    pRasterPath = pPath & "\" & pDefaultPath
                                                    If pDocName = pRasterPath Then
                                                        pWorkSpace = apProgMgr.pUtils.Try2OpenOrCreateFileGDB(pPath, MapName, apProgMgr.pApp.hWnd, flagFromInput, Nothing, True)
                                                        If Not pWorkSpace Is Nothing Then
                                                            flaginput = apProgMgr.SetRasterLocation(configNodeName, pDocName, mapElementName)
                                                        Else
                                                            exMessage = "Output path location " & wsname & " cannot be created."
                                                            Return False
                                                        End If
                                                    Else
                                                        exMessage = "Output path location " & wsname & " does not exist and is different from the default raster location " & pRasterPath & "."
                                                        Return False
                                                    End If
                                                Else
                                                    exMessage = "Output path location " & wsname & " does not exist and is different from the default raster location " & pRasterPath & "."
                                                    Return False

                                                End If
                                            End If
                                        End If
                                        ' Without a saved document pDocName becomes the
                                        ' geoprocessing workspace. Nothing is created, and the
                                        ' data element retry below decides whether the path is
                                        ' usable.
                                        If Not bIsInMxd Then
                                            pDocName = pGPUtilities.Workspace 'it is set but not to default location

                                        End If

                                    End If
                                End If
                            End If
                        End If
                        ' Retried after any workspace creation above. A path that still can't form
                        ' a raster data element is reported as an incorrect parameter.
                        Try
                            pDataElement = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPRasterLayerTypeClass, "")
                        Catch ex As Exception
                            pDataElement = Nothing
                        End Try
                        If pDataElement Is Nothing Then
                            exMessage = "Incorrect output parameter " & gpValue.GetAsText & "."
                            Return False
                        End If
                    End If
                    pDocName = pDataElement.GetPath
                    pLayerName = pDataElement.Name
                    ' Splits the element path into workspace and raster dataset name. A path
                    ' ending in "\<map element>" (case-insensitive), such as "C:\rasters\Fdr" for
                    ' "Fdr", gives wsPath "C:\rasters" and pRasterDsName "Fdr".
                    If pDocName.EndsWith("\") Then pDocName = pDocName.Substring(0, Len(pDocName) - 1)
                    If (Not mapElementName Is Nothing) Then
                        If (Not mapElementName = "") Then
                            If pDocName.ToLower.EndsWith("\" & mapElementName.ToLower) Then
                                wsPath = pDocName.Substring(0, Len(pDocName) - Len("\" & mapElementName))
                                pRasterDsName = mapElementName
                            Else
                                wsPath = pDocName
                                pRasterDsName = ""
                            End If
                        Else
                            wsPath = pDocName
                            pRasterDsName = ""
                        End If
                    Else
                        wsPath = pDocName
                        pRasterDsName = ""
                    End If
                Else
                    ' Bare-name raster: the output goes into the configured raster location,
                    ' created here when needed.
                    pDocName = apProgMgr.GetRasterLocation((configNodeName), mapElementName)
                    If pDocName.Contains(K_DefaultLocation) Then
                        bIsInMxd = False
                        If ApProgMgrInMap IsNot Nothing Then
                            bIsInMxd = apProgMgr.pUtils.IsDocumentSaved(ApProgMgrInMap.pApp, "", "", True)
                            If bIsInMxd Then
                                pPath = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                MapName = apProgMgr.pUtils.GetMxdName(apProgMgr.pApp)
                                If MapName.ToLower.EndsWith(".mxd") Then MapName = MapName.Substring(0, Len(MapName) - 4)
                                iDefaultLocation = apProgMgr.GetLocationType(configNodeName, 1)
                                If iDefaultLocation = 1 Then
                                    dSolt = ".gdb"
                                    pDefaultPath = MapName & dSolt
                                    pRasterPath = pPath & "\" & pDefaultPath
                                    pWorkSpace = CreateTargetVectorWorkspace(apProgMgr, pDefaultPath, pPath, mapElementName, spRef)
                                Else
                                    pRasterPath = pPath
                                    pWorkSpace = apProgMgr.pUtils.CreateRasterWorkspace(pPath & "\" & mapElementName, flagNewRaster)
                                End If
                                If Not pWorkSpace Is Nothing Then 'workspace is it create the default raster one                    
                                    pDocName = pWorkSpace.PathName
                                    wsPath = pRasterPath
                                    pRasterDsName = mapElementName
                                    flaginput = apProgMgr.SetRasterLocation(configNodeName, pRasterPath, mapElementName)
                                Else
                                    exMessage = "Could not create default raster location " & pRasterPath & "."
                                    Return False
                                End If
                            End If
                        End If
                        ' Without a saved document the geoprocessing workspace must be set. An
                        ' empty value stops the method with a message asking for a workspace or
                        ' raster location.
                        If Not bIsInMxd Then
                            pRasterPath = pGPUtilities.Workspace 'it is set but not to default location
                            If pRasterPath = "" Then
                                exMessage = "You need to set either the geoprocessing Workspace or the Arc Hydro Raster Location before running the tool."
                                Return False
                            End If
                            If pRasterPath.EndsWith("\") Then pRasterPath = pRasterPath.Substring(0, pRasterPath.Length - 1)
                            ' The workspace is opened through OpenVectorWorkSpace. A folder
                            ' workspace gets a <map element> subfolder created as the raster
                            ' workspace, which then becomes the dataset name. A geodatabase is
                            ' used as it is, with no dataset name.
                            pWorkSpace = apProgMgr.pUtils.OpenVectorWorkSpace(pRasterPath, 0)
                            If pWorkSpace Is Nothing Then
                                exMessage = "Default geoprocessing workspace (" & pRasterPath & ") does not exist."
                                Return False
                            Else
                                wsPath = pRasterPath
                                pRasterDsName = ""
                                If pWorkSpace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Then
                                    pWorkSpace = apProgMgr.pUtils.CreateRasterWorkspace(pRasterPath & "\" & mapElementName, flagFromInput)
                                    If pWorkSpace Is Nothing Then
                                        exMessage = "Cannot create default raster location " & pRasterPath & "\" & mapElementName & "."
                                        Return False
                                    Else
                                        pRasterDsName = mapElementName
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' An explicit raster location is created or opened directly. When it is a
                        ' folder, rasters go into a <map element> subfolder: "D:\grids" with "Fdr"
                        ' gives wsPath "D:\grids" and pRasterDsName "Fdr".
                        If pDocName.EndsWith("\") Then pDocName = pDocName.Substring(0, pDocName.Length - 1)
                        pWorkSpace = apProgMgr.pUtils.CreateRasterWorkspace(pDocName, flagFromInput)
                        If pWorkSpace Is Nothing Then
                            exMessage = "Cannot create default raster location " & pDocName & "."
                            Return False
                        Else
                            wsPath = pDocName
                            pRasterDsName = ""
                            If pWorkSpace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Then
                                pWorkSpace = apProgMgr.pUtils.CreateRasterWorkspace(pDocName & "\" & mapElementName, flagFromInput)
                                If pWorkSpace Is Nothing Then
                                    exMessage = "Cannot create default raster location " & pDocName & "\" & mapElementName & "."
                                    Return False
                                Else
                                    wsPath = pDocName
                                    pRasterDsName = mapElementName
                                End If
                            End If
                        End If
                    End If
                    pLayerName = gpValue.GetAsText

                End If
                ' Rasters are only located and recorded; unlike features and tables, nothing is
                ' opened or created and no fields are checked.
                UpdateApLayer(apProgMgr, aplayer, pLayerName, pLayerName, wsPath, pRasterDsName)
                UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, pLayerName, pLayerName, wsPath, pRasterDsName)
            End If
            ' Also reached after feature or table field checks that appended missing-field
            ' messages to exMessage, so True can come with a non-empty message.
            Return True
        Catch ex As Exception
            ' Any exception, including index errors from paths with too few segments, replaces
            ' exMessage with the full exception text. The function then ends without a Return and
            ' yields False.
            exMessage = ex.ToString
        Finally
            ' Finally runs on every exit path, including the early Returns, and releases the COM
            ' reference to the last workspace held in pWorkSpace.
            If pWorkSpace IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkSpace)
                pWorkSpace = Nothing
            End If
        End Try
    End Function
#End Region
End Class
