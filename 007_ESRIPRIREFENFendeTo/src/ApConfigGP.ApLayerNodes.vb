' Keeps ApLayer entries in an XML configuration document, and ApLayer objects, in step with
' geoprocessing input and output values. GetApLayerNode finds a layer node under a named map view.
' When that node is missing, it builds the MapViews, MapView and ApLayers chain and copies in the
' TemplateView layer node with the same tag. The update functions turn a GP value, or values
' supplied by the caller, into a dataset name, workspace path and feature dataset name, and write
' them as attributes on that node. UpdateApLayerAndNode also sets these values on the ApLayer
' object and saves it to XML. UpdateInputApLayerWithData uses these functions for inputs, then
' checks or adds fields according to each field's MustExist code.
Imports System.Xml
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcCatalogUI
Imports ESRI.ArcGIS.esriSystem.varArray
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms
Imports System.IO.File

Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfigGP
    Inherits ApConfig

    ''' <summary>
    ''' An empty mapElementName only reads from TemplateView and never creates nodes. Otherwise the
    ''' map-view copy is looked up first and created on demand, so a later call for the same tag
    ''' finds the copy made earlier. Any exception is swallowed, and the function then falls through
    ''' and returns Nothing.
    ''' </summary>
    Shared Function GetApLayerNode( _
            ByRef apProgMgr As ApProgworkMgr, _
            ByVal configNodeName As String, _
            ByVal mapElementName As String, _
            ByVal tagName As String) As System.Xml.XmlNode


        Try
            Dim resultNode As XmlNode
            Dim pNode As XmlNode
            Dim pParentNode As XmlNode
            Dim MapViewsNode As XmlNode
            Dim ApLayersNode As XmlNode
            Dim ApLayerNode As XmlNode

            Dim environmentNode As XmlNode
            Dim mapViewNode As XmlNode
            Dim pElement As XmlElement

            If mapElementName = "" Then
                resultNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/TemplateView/ApLayers/ApLayer[@TagName='" & tagName & "']")
            Else
                resultNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/MapViews/MapView[@TagName='" & mapElementName & "']/ApLayers/ApLayer[@TagName='" & tagName & "']")

                ' Example: MapView 'A' exists but has no ApLayers child. ApLayersNode is Nothing,
                ' MapViewsNode is found, and the lookup for MapView 'A' succeeds. A new ApLayers
                ' child is then created under it and the template layer is copied in.
                If resultNode Is Nothing Then
                    ApLayersNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/MapViews/MapView[@TagName='" & mapElementName & "']/ApLayers")
                    If ApLayersNode Is Nothing Then
                        MapViewsNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/MapViews")
                        If MapViewsNode Is Nothing Then
                            ' With no MapViews element at all, both MapViews and a MapView are
                            ' created beneath the config node. The TagName attribute is set so
                            ' that the attribute-based XPath lookups below match the new element.
                            pParentNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName)
                            MapViewsNode = CreateAndInsertNode(pParentNode, "MapViews")
                            mapViewNode = CreateAndInsertNode(MapViewsNode, "MapView")
                            pElement = mapViewNode
                            pElement.SetAttribute(ApConfigWork.K_TagName, mapElementName)

                        Else

                            ' MapViews exists, but this particular map view may not; it is created
                            ' only when the TagName lookup finds nothing.
                            mapViewNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/MapViews/MapView[@TagName='" & mapElementName & "']")
                            If mapViewNode Is Nothing Then
                                mapViewNode = CreateAndInsertNode(MapViewsNode, "MapView")
                                pElement = mapViewNode
                                pElement.SetAttribute(ApConfigWork.K_TagName, mapElementName)
                            End If

                        End If

                        ' Queried again so that every branch above, whether it created the MapView
                        ' or found it, continues with the same node.
                        mapViewNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/MapViews/MapView[@TagName='" & mapElementName & "']")

                        ApLayersNode = CreateAndInsertNode(mapViewNode, "ApLayers")

                        ' The template ApLayer with the requested tag is the source copied into
                        ' the map view. The node returned by the XML manager's InsertNodeUnder
                        ' becomes the result.
                        pNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/TemplateView/ApLayers/ApLayer[@TagName='" & tagName & "']")

                        resultNode = apProgMgr.XMLMgr.InsertNodeUnder(ApLayersNode, pNode, True, Nothing, Nothing, True)

                    Else
                        ' ApLayers already exists but has no layer with this tag, so only the
                        ' template layer is copied in.
                        pNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/TemplateView/ApLayers/ApLayer[@TagName='" & tagName & "']")
                        resultNode = apProgMgr.XMLMgr.InsertNodeUnder(ApLayersNode, pNode, True, Nothing, Nothing, True)
                    End If

                End If

            End If

            Return resultNode
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Derives a name, workspace path and feature dataset from a feature or raster GP value. It
    ''' writes them to the map view's layer node, creating that node from the template if needed.
    ''' Name and alias both receive the dataset name. Returns Nothing for a null or empty value, or
    ''' when any step throws.
    ''' </summary>
    Shared Function UpdateApLayerNode(ByVal gpValue As ESRI.ArcGIS.Geodatabase.IGPValue, _
                                      ByRef apProgMgr As ApProgworkMgr, _
                                      ByVal configNodeName As String, _
                                      ByVal mapElementName As String, _
                                      ByVal tagName As String) As System.Xml.XmlNode

        Dim dataPath As String = ""
        Try
            Dim nodeName As String
            Dim aplayer As XmlNode

            Dim geodataset As IDataset
            Dim featureClass As IFeatureClass
            Dim fdName As String
            Dim filter As IQueryFilter

            Dim gp As ESRI.ArcGIS.Geoprocessing.GPUtilities
            fdName = ""

            gp = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            If gpValue Is Nothing Then Return Nothing
            If gpValue.IsEmpty Then Return Nothing
            ' For feature inputs, the decoded feature class supplies the workspace path and the
            ' dataset name. When the class sits inside a feature dataset, that dataset's name goes
            ' to fdName; otherwise fdName stays empty.
            If TypeOf gpValue Is ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer Or TypeOf gpValue Is ESRI.ArcGIS.Geodatabase.IDEFeatureClass Then

                gp.DecodeFeatureLayer(gpValue, featureClass, filter)

                If Not featureClass Is Nothing Then

                    geodataset = featureClass
                    Dim fd As IFeatureDataset
                    fd = featureClass.FeatureDataset

                    If fd Is Nothing Then
                        dataPath = geodataset.Workspace.PathName
                        fdName = ""
                        nodeName = geodataset.Name
                    Else
                        dataPath = geodataset.Workspace.PathName
                        fdName = fd.Name
                        nodeName = geodataset.Name
                    End If

                End If

            End If

            If TypeOf gpValue Is ESRI.ArcGIS.Geoprocessing.IGPRasterLayer Or TypeOf gpValue Is ESRI.ArcGIS.Geodatabase.IDERasterDataset Then

                ' Opening the dataset from the value itself is tried first, then opening it from
                ' the value's text form.
                geodataset = gp.OpenDataset(gpValue)
                If geodataset Is Nothing Then
                    geodataset = gp.OpenDatasetFromLocation(gpValue.GetAsText)
                End If
                If Not (geodataset Is Nothing) Then
                    dataPath = geodataset.Workspace.PathName
                    ' The trailing backslash is removed first so that the suffix test below
                    ' compares against the last name in the path.
                    If dataPath.EndsWith("\") Then
                        dataPath = Microsoft.VisualBasic.Left(dataPath, Len(dataPath) - 1)
                    End If
                    ' If the path text ends with the map view name (compared case-insensitively as
                    ' plain text), that name is cut off and used as the dataset name. Example:
                    ' workspace 'C:\data\MV1\' with map view 'MV1' gives dataPath 'C:\data\' and
                    ' fdName 'MV1'.
                    If dataPath.ToLower.EndsWith(mapElementName.ToLower) Then 'if ends with map view name
                        dataPath = Microsoft.VisualBasic.Left(dataPath, Len(dataPath) - Len(mapElementName))
                        fdName = mapElementName
                    End If
                    nodeName = geodataset.Name
                End If


                ' After this step raster paths end with a backslash. The feature branch above
                ' leaves its path exactly as the workspace reports it.
                If dataPath <> "" Then
                    If Not dataPath.EndsWith("\") Then
                        dataPath = dataPath + "\"
                    End If
                End If
            End If

            ' The node is fetched only after decoding, so a decoding exception reaches the handler
            ' before any MapView or ApLayers structure is created.
            aplayer = GetApLayerNode(apProgMgr, configNodeName, mapElementName, tagName)


            'updates attributes
            UpdateAttribute(aplayer, ApConfigWork.K_Name, nodeName)
            ' Alias receives the same dataset name as Name.
            UpdateAttribute(aplayer, ApConfigWork.K_Alias, nodeName)
            UpdateAttribute(aplayer, ApConfigWork.K_TargetLocation, dataPath)
            UpdateAttribute(aplayer, ApConfigWork.K_TargetDataset, fdName)

            Return aplayer

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Sets the four properties on the object and persists it through its own Save2XML. Returns the
    ''' same instance, or Nothing if a setter or the save throws.
    ''' </summary>
    Shared Function UpdateApLayer(ByRef apProgMgr As ApProgworkMgr, _
                                   ByRef apLayer As ApLayer, _
                                   ByVal name As String, _
                                   ByVal aliasVal As String, _
                                   ByVal targetLocation As String, _
                                   ByVal targetDataset As String) As ApLayer
        Try


            apLayer.Name = name
            apLayer.AliasName = aliasVal
            apLayer.TargetLocation = targetLocation
            apLayer.TargetDataset = targetDataset

            apLayer.Save2XML(apProgMgr.XMLMgr)

            Return apLayer
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes caller-supplied values to the layer node that GetApLayerNode locates, or creates from
    ''' the template. Unlike the GP-value overload, nothing is decoded here.
    ''' </summary>
    Shared Function UpdateApLayerNode(ByRef apProgMgr As ApProgworkMgr, _
                                      ByVal configNodeName As String, _
                                      ByVal mapElementName As String, _
                                      ByVal tagName As String, _
                                     ByVal name As String, _
                                    ByVal aliasName As String, _
                                    ByVal datapath As String, _
                                    ByVal targetDataset As String) As System.Xml.XmlNode


        Try
            Dim xmlnode As XmlNode ' new node added
            Dim aplayer As XmlNode
            ' With an empty mapElementName this updates the TemplateView layer node directly.
            aplayer = GetApLayerNode(apProgMgr, configNodeName, mapElementName, tagName)
            xmlnode = aplayer
            UpdateAttribute(xmlnode, ApConfigWork.K_Name, name)
            UpdateAttribute(xmlnode, ApConfigWork.K_Alias, aliasName)
            UpdateAttribute(xmlnode, ApConfigWork.K_TargetLocation, datapath)
            UpdateAttribute(xmlnode, ApConfigWork.K_TargetDataset, targetDataset)

            Return xmlnode

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Updates the ApLayer object and then the XML node found by the layer's TagName, both with
    ''' name and aliasName.
    ''' </summary>
    Shared Function UpdateApLayerAndNode(ByRef apProgMgr As ApProgworkMgr, _
                                      ByVal configNodeName As String, _
                                      ByVal mapElementName As String, _
                                      ByVal apLayer As ApLayer, _
                                      ByVal name As String, _
                                     ByVal aliasName As String, _
                                    ByVal targetLocation As String, _
                                    ByVal targetDataset As String) As System.Xml.XmlNode


        ' The object is updated and saved first. The node is then looked up by the object's
        ' TagName, so the object and the node end up with the same four values.
        Try
            Dim xmlnode As XmlNode ' new node added

            ' UpdateApLayer handles its own exceptions, so the node attributes below are still
            ' written even when the object save fails.
            UpdateApLayer(apProgMgr, apLayer, name, aliasName, targetLocation, targetDataset)

            Dim layerNode As XmlNode

            ' For a new map view, the node is copied from the template at this point and then
            ' receives the values.
            layerNode = GetApLayerNode(apProgMgr, configNodeName, mapElementName, apLayer.TagName)
            xmlnode = layerNode
            UpdateAttribute(xmlnode, ApConfigWork.K_Name, name)
            UpdateAttribute(xmlnode, ApConfigWork.K_Alias, aliasName)
            UpdateAttribute(xmlnode, ApConfigWork.K_TargetLocation, targetLocation)
            UpdateAttribute(xmlnode, ApConfigWork.K_TargetDataset, targetDataset)

            Return xmlnode

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Output values usually name data that does not exist yet, so no dataset is opened. Text
    ''' containing a backslash is parsed into a data element for its path and name. Bare text is
    ''' treated as a name placed under targetLocation.
    ''' </summary>
    Shared Function GetOutputDataPathAndNameFromGPValue(ByVal gpValue As ESRI.ArcGIS.Geodatabase.IGPValue, ByRef datapath As String, ByRef name As String, ByVal targetLocation As String) As Boolean
        Try
            Dim geodataset As ESRI.ArcGIS.Geodatabase.IDataset
            Dim deRasterDataset As ESRI.ArcGIS.Geodatabase.IDataElement
            Dim deFeatureClass As ESRI.ArcGIS.Geodatabase.IDataElement

            Dim featureClass As IFeatureClass
            Dim fdName As String, fClassName As String
            Dim filter As IQueryFilter

            Dim gp As ESRI.ArcGIS.Geoprocessing.GPUtilities
            gp = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            ' The default-location marker maps to an empty path, so bare names get no folder.
            If targetLocation = ApConfigWork.K_DefaultLocation Then
                targetLocation = ""
            End If

            If TypeOf gpValue Is ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer Or TypeOf gpValue Is ESRI.ArcGIS.Geodatabase.IDEFeatureClass Then
                If gpValue.GetAsText.Contains("\") Then 'If it contains slash, this is an actual feature class path, not shape this and other gis files
                    Try
                        ' If CreateDataElement throws, deFeatureClass stays Nothing and GetPath
                        ' then throws, so the outer handler returns False. The raster branch below
                        ' tests for Nothing instead.
                        deFeatureClass = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPFeatureLayerType, "")
                    Catch ex As Exception
                        deFeatureClass = Nothing
                    End Try
                    datapath = deFeatureClass.GetPath
                    name = deFeatureClass.Name
                Else
                    ' Example: value 'out_streams' with targetLocation 'C:\ws' gives datapath
                    ' 'C:\ws' and name 'out_streams'.
                    datapath = targetLocation
                    name = gpValue.GetAsText
                End If
            End If

            If TypeOf gpValue Is ESRI.ArcGIS.Geoprocessing.IGPRasterLayer Or TypeOf gpValue Is ESRI.ArcGIS.Geodatabase.IDERasterDataset Then
                If gpValue.GetAsText.Contains("\") Then 'If it contains slash, this is an actual raster path
                    Try
                        deRasterDataset = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPRasterLayerType, "")
                    Catch ex As Exception
                        deRasterDataset = Nothing
                    End Try
                    ' A raster path that cannot be parsed returns False and leaves datapath and
                    ' name unchanged.
                    If deRasterDataset Is Nothing Then
                        Return False
                    Else
                        datapath = deRasterDataset.GetPath
                        name = deRasterDataset.Name
                    End If
                Else
                    datapath = targetLocation
                    name = gpValue.GetAsText
                End If
            End If

            ' True is also returned for values that are neither feature nor raster, with datapath
            ' and name left as passed in.
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens the input dataset and reports its workspace path, with any feature dataset appended as
    ''' a subfolder, together with the dataset name. Example: feature class 'Streams' in feature
    ''' dataset 'Hydro' of workspace 'C:\db.gdb' gives datapath 'C:\db.gdb\Hydro' and name
    ''' 'Streams'.
    ''' </summary>
    Shared Function GetInputDataPathAndNameFromGPValue(ByVal gpValue As ESRI.ArcGIS.Geodatabase.IGPValue, ByRef datapath As String, ByRef name As String) As Boolean
        Try
            Dim geodataset As IDataset
            Dim featureClass As IFeatureClass
            Dim fdName As String
            Dim filter As IQueryFilter
            Dim gp As ESRI.ArcGIS.Geoprocessing.GPUtilities
            gp = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass


            If TypeOf gpValue Is ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer Or TypeOf gpValue Is ESRI.ArcGIS.Geodatabase.IDEFeatureClass Then
                gp.DecodeFeatureLayer(gpValue, featureClass, filter)
                If Not featureClass Is Nothing Then
                    geodataset = featureClass
                    Dim fd As IFeatureDataset
                    fd = featureClass.FeatureDataset

                    If fd Is Nothing Then
                        datapath = geodataset.Workspace.PathName
                        name = geodataset.Name
                    Else
                        datapath = geodataset.Workspace.PathName & "\" & fd.Name
                        name = geodataset.Name
                    End If
                End If
            End If

            ' A raster is opened from the value first and then from its text; if both fail, the
            ' outputs are left untouched.
            If TypeOf gpValue Is ESRI.ArcGIS.Geoprocessing.IGPRasterLayer Or TypeOf gpValue Is ESRI.ArcGIS.Geodatabase.IDERasterDataset Then
                geodataset = gp.OpenDataset(gpValue)
                If geodataset Is Nothing Then
                    geodataset = gp.OpenDatasetFromLocation(gpValue.GetAsText)
                End If
                If Not (geodataset Is Nothing) Then
                    datapath = geodataset.Workspace.PathName
                    name = geodataset.Name
                End If
            End If

            ' Any other value type also returns True. On exception the function falls through and
            ' returns the Boolean default, False.
            Return True

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Binds an input GP value to an ApLayer. It decodes the value into a layer, table or raster
    ''' and records its name and location in the object and in the map view's XML node. For features
    ''' and tables it then merges field definitions into the configured layer and checks each field
    ''' by its MustExist code. Code 1 missing adds an error, 2 missing adds a warning for features
    ''' or an error for tables, and 3 missing creates the field. Field problems only add to the
    ''' messages; False comes from decode failures or exceptions.
    ''' </summary>
    Shared Function UpdateInputApLayerWithData(ByRef apProgMgr As ApProgworkMgr,
                                               ByVal configNodeName As String,
                                               ByVal mapElementName As String,
                                               ByVal gpValue As ESRI.ArcGIS.Geodatabase.IGPValue,
                                               ByRef aplayer As ApLayer, ByRef exMessage As String,
                                               Optional ByRef exWarning As String = "") As Boolean
        Dim apField As ApField
        Dim apLayerTarget As ApLayer
        Dim apFieldSource As ApField
        Dim apFields As ApFields
        Dim lyScratchName As String
        Dim dataSet As IDataset
        Dim fC As IFeatureClass
        Dim fieldName As String
        Dim fds As IFeatureDataset
        Dim fLayer As IFeatureLayer
        Dim fSelection As IFeatureSelection

        Dim gp As IGPUtilities2
        Dim lyrName As String
        Dim queryfilter As IQueryFilter
        Dim rasterDataSet As IRasterDataset
        Dim rLayer As IRasterLayer
        Dim tb As ITable
        Dim workspace As IWorkspace
        Dim workspacePath As String
        Dim workspacePathXY As String = ""
        Dim addFieldMessage As String

        Try
            ' Returning True for a null or empty value treats an unset input as acceptable.
            If gpValue Is Nothing Then Return True
            If gpValue.IsEmpty Then Return True

            gp = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            ' The configured layer for this map view, matched by tag, becomes the merge target.
            ' The passed-in layer is used directly when none is found.
            apLayerTarget = GetApLayer(apProgMgr, configNodeName, mapElementName, aplayer.TagName)

            If apLayerTarget Is Nothing Then
                apLayerTarget = aplayer
            End If

            If apLayerTarget Is Nothing Then
                exMessage = exMessage & "Input layer not correctly set. Make sure you Arc Hydro Configuration XML is correctly set."
                Return False
            End If

            If TypeOf gpValue Is ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer Or TypeOf gpValue Is ESRI.ArcGIS.Geodatabase.IDEFeatureClass Then
                Try
                    ' DecodeLayer gives an existing feature layer and its selection. If it throws,
                    ' a new FeatureLayer named after the ApLayer is built and only the feature
                    ' class is decoded; fC becomes Nothing if that also throws.
                    fLayer = gp.DecodeLayer(gpValue)
                    fSelection = fLayer
                    fC = fLayer.FeatureClass
                Catch ex As Exception
                    fLayer = Nothing
                End Try

                Try
                    If fLayer Is Nothing Then
                        fLayer = New FeatureLayer
                        fLayer.Name = aplayer.Name
                        gp.DecodeFeatureLayer(gpValue, fC, queryfilter)
                    End If
                Catch ex As Exception
                    fC = Nothing
                End Try

                If Not (fC Is Nothing) Then


                    dataSet = fC
                    workspace = dataSet.Workspace
                    lyrName = dataSet.Name
                    workspacePath = workspace.PathName
                    workspacePathXY = workspace.PathName
                    fds = fC.FeatureDataset
                    ' fieldName holds the feature dataset name here, empty when the class sits
                    ' directly in the workspace, and it becomes TargetDataset.
                    If fds Is Nothing Then

                        fieldName = ""
                    Else
                        fieldName = fds.Name
                    End If

                    ' The object and node are updated before the fields are merged, so the
                    ' TargetLocation and Name copied to the target below reflect the decoded data.
                    UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, lyrName, lyrName, workspacePath, fieldName)

                    fLayer.FeatureClass = fC
                    aplayer.pLayer = fLayer
                    'Load then into apLayer
                    apFields = aplayer.Fields

                    apLayerTarget.TargetLocation = aplayer.TargetLocation
                    apLayerTarget.Name = aplayer.Name

                    'First makes sure all required layers are set up to not required
                    For Each apField In apLayerTarget.Fields.Values
                        ' Required fields start at code 3, so a missing one is created in the data
                        ' unless the source fields below raise it to 1.
                        If apField.Required Then
                            apField.MustExist = 3
                        End If
                    Next
                    ' Go thru the fields output from the gpValue
                    ' If the field was not found in the apLayer config section, use it
                    ' If the field was found in the apLayer config section, update its MustExist property from the gpValue output
                    For Each apFieldSource In apFields.Values
                        ' Example: a required field whose source code is 1 becomes 1, and a
                        ' missing column is reported as an error; with source code 2 it stays 3
                        ' and the column is added. A non-required field takes the source code. A
                        ' tag absent from the target is added as it is.
                        apField = apLayerTarget.Fields.GetApFieldByTagName(apFieldSource.TagName)
                        If apField Is Nothing Then
                            apField = apFieldSource
                            apLayerTarget.Fields.Add(apFieldSource, apFieldSource.TagName)
                        Else
                            If apField.Required = False Then
                                apField.MustExist = apFieldSource.MustExist
                            Else
                                If apFieldSource.MustExist = 1 Then apField.MustExist = apFieldSource.MustExist
                            End If
                        End If
                    Next

                    For Each apField In apLayerTarget.Fields.Values
                        If apField.MustExist = 1 Then
                            ' FindField returns -1 when the column is absent. A line break is
                            ' inserted only when the message already has text.
                            If fC.FindField(apField.Name) = -1 Then
                                If exMessage <> "" Then
                                    exMessage = exMessage & vbCrLf & _
                                        apField.Name & " does not exist for " & apLayerTarget.TagName & "!"
                                Else
                                    exMessage = apField.Name & " does not exist for " & apLayerTarget.TagName & "!"
                                End If
                            End If
                        End If

                        If apField.MustExist = 2 Then
                            If fC.FindField(apField.Name) = -1 Then
                                If exWarning <> "" Then
                                    exWarning = exWarning & vbCrLf & _
                                        apField.Name & " does not exist for " & apLayerTarget.TagName & "!"
                                Else
                                    exWarning = apField.Name & " does not exist for " & apLayerTarget.TagName & "!"
                                End If
                            End If
                        End If

                        If apField.MustExist = 3 Then
                            If fC.FindField(apField.Name) = -1 Then
                                ' AddFieldAO creates the column defined for this tag on the target
                                ' layer. Its failure text is appended, and the loop continues.
                                If Not AddFieldAO(fC, apLayerTarget, apField.TagName, addFieldMessage) Then
                                    exMessage = exMessage & vbCrLf & addFieldMessage
                                End If
                            End If
                        End If
                    Next

                    ' The merged field set replaces the layer's own, so callers see the effective
                    ' codes.
                    aplayer.Fields = apLayerTarget.Fields

                Else
                    exMessage = "Input " & gpValue.GetAsText & " not properly set."
                    Return False
                End If

            ElseIf TypeOf gpValue Is ESRI.ArcGIS.Geoprocessing.IGPTableView Or TypeOf gpValue Is ESRI.ArcGIS.Geodatabase.IDETable Then
                ' Tables follow the same steps without a feature dataset. UpdateApLayerAndNode
                ' repeats the object update from the line before and also writes the node.
                gp.DecodeTableView(gpValue, tb, queryfilter)

                If Not tb Is Nothing Then

                    dataSet = tb
                    workspace = dataSet.Workspace
                    workspacePath = workspace.PathName
                    lyrName = dataSet.Name
                    ' Update apLayer and also aplayer
                    UpdateApLayer(apProgMgr, aplayer, lyrName, lyrName, workspacePath, "")
                    UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, lyrName, lyrName, workspacePath, "")
                    aplayer.pTable = tb
                    'Load then into apLayer
                    apFields = aplayer.Fields

                    apLayerTarget.TargetLocation = aplayer.TargetLocation
                    apLayerTarget.Name = aplayer.Name

                    'First makes sure all required layers are set up to not required
                    For Each apField In apLayerTarget.Fields.Values
                        ' Here a required field keeps code 3 whatever the source says, because
                        ' only non-required fields take the source value below.
                        If apField.Required Then
                            apField.MustExist = 3
                        End If
                    Next

                    For Each apFieldSource In apFields.Values
                        apField = apLayerTarget.Fields.GetApFieldByTagName(apFieldSource.TagName)
                        If apField Is Nothing Then
                            apField = apFieldSource
                            apLayerTarget.Fields.Add(apFieldSource, apFieldSource.TagName)
                        Else
                            If apField.Required = False Then
                                apField.MustExist = apFieldSource.MustExist
                            End If
                        End If
                    Next

                    For Each apField In apLayerTarget.Fields.Values
                        ' For tables, codes 1 and 2 both go to exMessage, and each entry is
                        ' preceded by a line break even when the message was empty.
                        If apField.MustExist = 2 OrElse apField.MustExist = 1 Then
                            If tb.FindField(apField.Name) = -1 Then
                                exMessage = exMessage & vbCrLf & _
                                    apField.Name & " does not exist for " & apLayerTarget.TagName & "!"
                            End If
                        End If

                        If apField.MustExist = 3 Then
                            If tb.FindField(apField.Name) = -1 Then
                                If Not AddFieldAO(tb, apLayerTarget, apField.TagName, addFieldMessage) Then
                                    exMessage = exMessage & vbCrLf & addFieldMessage
                                End If
                            End If
                        End If
                    Next

                    aplayer.Fields = apLayerTarget.Fields

                Else
                    exMessage = exMessage & "Input " & gpValue.GetAsText & " not properly set."
                    Return False
                End If

            End If

            ' Checked separately from the feature/table chain. The raster is wrapped in a new
            ' RasterLayer, and no field checks apply.
            If TypeOf gpValue Is ESRI.ArcGIS.Geoprocessing.IGPRasterLayer Or TypeOf gpValue Is ESRI.ArcGIS.Geodatabase.IDERasterDataset Then

                gp.DecodeRasterLayer(gpValue, rasterDataSet)
                If Not rasterDataSet Is Nothing Then
                    dataSet = rasterDataSet
                    workspacePath = dataSet.Workspace.PathName
                    lyrName = dataSet.Name

                    rLayer = New RasterLayerClass
                    rLayer.CreateFromDataset(rasterDataSet)
                    aplayer.pLayer = rLayer

                    UpdateApLayer(apProgMgr, aplayer, lyrName, lyrName, workspacePath, "")
                    UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, lyrName, lyrName, workspacePath, "")

                Else
                    exMessage = exMessage & "Input " & gpValue.GetAsText & " not properly set."
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            ' The full exception text replaces any messages gathered so far.
            exMessage = ex.ToString
            Return False
        Finally
            ' workspace is assigned only in the feature and table branches. ReleaseComObject drops
            ' this wrapper's reference to the COM workspace whether the method returned normally
            ' or threw.
            If (Not workspace Is Nothing) Then
                Marshal.ReleaseComObject(workspace)
                workspace = Nothing
            End If
        End Try
    End Function

End Class
