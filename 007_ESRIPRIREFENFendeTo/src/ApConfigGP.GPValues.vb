' Builds geoprocessing parameter values and parameter definitions from configured layers, and
' finds the framework extension and the XML configuration those layers come from. A caller first
' gets the manager through GetProgMgrInMap, which uses ApProgMgrInMap and reloads the
' configuration file when the node name differs. GetApLayer then resolves a layer from the XML,
' creating a template entry when needed, and computes its target location through a ByRef
' argument. The GPValueFromApLayer overloads turn a layer and its location into an IGPValue. All
' of these work through shared state such as m_gpUtilities, m_apProgMgr and m_mapElementName.
Imports System.Math
Imports System.Xml
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Public Partial Class ApConfigGP
    Inherits ApConfig

    ''' <summary>
    ''' Builds the value path from the layer's own TargetLocation and TargetDataset and ends it with
    ''' the AliasName. For example, "C:\Data" with dataset "Rivers" and alias "Flow" gives
    ''' "C:\Data\Rivers\Flow". Only raster and vector layers are handled. Because the Catch block is
    ''' empty, any exception makes the function return Nothing.
    ''' </summary>
    Public Shared Function GPValueFromApLayer(ByVal apLayer As ApLayer, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection) As IGPValue
        Try
            Dim gp As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim layerType As ApLayer.ApLayerType = apLayer.LayerType
            Dim targetLocation As String
            Select Case layerType
                Case ApLayer.ApLayerType.ApRaster
                    targetLocation = apLayer.TargetLocation
                    ' The raster dataset is joined with a separator unless the location is empty or
                    ' already ends in one.
                    If (apLayer.TargetDataset <> "") Then
                        If targetLocation = "" OrElse targetLocation.EndsWith("\") Then
                            targetLocation = targetLocation + apLayer.TargetDataset
                        Else
                            targetLocation = targetLocation + "\" + apLayer.TargetDataset
                        End If
                    End If
                    ' With neither a location nor a dataset, the alias alone is passed, so the
                    ' value names a layer rather than a path.
                    If targetLocation = "" Then
                        Return m_gpUtilities.CreateParameterValue(apLayer.AliasName, New GPRasterLayerType, direction)
                    Else
                        If Not targetLocation.EndsWith("\") Then
                            targetLocation = targetLocation + "\"
                        End If
                        Return m_gpUtilities.CreateParameterValue(targetLocation + apLayer.AliasName, New GPRasterLayerType, direction)
                    End If
                ' This is the same joining as for rasters but produces a feature layer value. A
                ' location that already ends in "\" is not given a second separator.
                Case ApLayer.ApLayerType.ApVector
                    targetLocation = apLayer.TargetLocation
                    If (apLayer.TargetDataset <> "") Then
                        If Not targetLocation.EndsWith("\") Then
                            targetLocation = targetLocation + "\" + apLayer.TargetDataset
                        Else
                            targetLocation = targetLocation + apLayer.TargetDataset
                        End If
                    End If
                    If targetLocation = "" Then
                        Return m_gpUtilities.CreateParameterValue(apLayer.AliasName, New GPFeatureLayerType, direction)
                    Else
                        If Not targetLocation.EndsWith("\") Then
                            targetLocation = targetLocation + "\"
                        End If
                        Return m_gpUtilities.CreateParameterValue(targetLocation + apLayer.AliasName, New GPFeatureLayerType, direction)
                    End If
                ' Tables and any other layer type get no value from this overload.
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
        Finally
        End Try
    End Function
    ''' <summary>Create a GPValue from the layer name, layerType and targetLocation; gpUtilities encapsulates the appropriate GPValue</summary>
    ''' <returns>GPValue</returns>
    Public Shared Function GPValueFromApLayer(ByVal targetLocation As String, ByVal apLayer As ApLayer, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection) As IGPValue
        ' The caller supplies the location here, so the layer's TargetDataset is ignored. For
        ' example, "C:\Out" with alias "Roads" gives "C:\Out\Roads".
        Try
            'Determine the workspace to read the data from.
            Dim layerType As ApLayer.ApLayerType = apLayer.LayerType
            If targetLocation <> "" Then
                If Not targetLocation.EndsWith("\") Then
                    targetLocation = targetLocation + "\"
                End If
            End If
            ' This check runs after the separator is added. A location holding the default marker
            ' is dropped, so only the alias name is passed. An empty location stays empty and also
            ' yields the bare alias.
            If targetLocation.Contains(ApConfigWork.K_DefaultLocation) Then
                targetLocation = ""
            End If

            ' Unlike the other overload, tables are supported here and become table view values.
            Select Case layerType
                Case ApLayer.ApLayerType.ApRaster
                    Return m_gpUtilities.CreateParameterValue(targetLocation + apLayer.AliasName, New GPRasterLayerType, direction)
                Case ApLayer.ApLayerType.ApVector
                    Return m_gpUtilities.CreateParameterValue(targetLocation + apLayer.AliasName, New GPFeatureLayerType, direction)
                Case ApLayer.ApLayerType.ApTable
                    Return m_gpUtilities.CreateParameterValue(targetLocation + apLayer.AliasName, New GPTableViewType, direction)
                Case Else
                    Return Nothing
            End Select

        Catch ex As Exception
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Makes a derived output raster parameter whose value points into the scratch workspace. The
    ''' name is appended directly after the "%scratchworkspace%" variable with no separator
    ''' inserted. Any exception returns Nothing.
    ''' </summary>
    Public Shared Function GetGPParameterRasterTemp(ByVal paramName As String, ByVal name As String) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Dim parameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Try
            parameter = New GPParameter
            With parameter
                .Name = paramName
                .DataType = New GPRasterLayerType
                .Value = m_gpUtilities.CreateParameterValue("%scratchworkspace%" + name, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                .ParameterType = esriGPParameterType.esriGPParameterTypeDerived
            End With
            Return parameter
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Makes a derived output feature layer parameter with an empty GPFeatureLayer as its value, so
    ''' the tool must fill it at run time. Any exception returns Nothing.
    ''' </summary>
    Public Shared Function GetGPParameterDerivedFeatureTypeClass(ByVal paramName As String, ByVal displayName As String) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        ' Derived FeatureClass
        Dim parameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Try
            parameter = New GPParameter
            With parameter
                .DataType = New GPFeatureLayerType
                .Value = New GPFeatureLayer
                .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                .DisplayName = displayName
                .Name = paramName
                .ParameterType = esriGPParameterType.esriGPParameterTypeDerived
            End With
            Return parameter
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Wraps defaultSR in a GPSpatialReference and uses it as the parameter's starting value. The
    ''' direction and parameter type come from the caller, so the parameter can be used for input or
    ''' output. Any exception returns Nothing.
    ''' </summary>
    Public Shared Function GetGPParameterSpatialReference(ByVal defaultSR As ESRI.ArcGIS.Geometry.ISpatialReference, _
                                                             ByVal paramName As String, _
                                                             ByVal displayName As String, _
                                                             ByVal direction As esriGPParameterDirection, _
                                                             ByVal paramType As esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Try
            Dim gpSr As IGPSpatialReference
            gpSr = New GPSpatialReference
            gpSR.SpatialReference = defaultSR

            Dim parameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New GPParameter
            With parameter
                .Name = paramName
                .DisplayName = displayName
                .DataType = New GPSpatialReferenceType
                .Value = gpSR
                .Direction = direction
                .ParameterType = paramType
            End With

            Return parameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each read asks the running application, through the AppRef ProgID, for its document. Only
    ''' inside ArcMap (IMxApplication) does it refresh m_doc, m_map and the stored name from the
    ''' focus map. Elsewhere, or on any error, it returns the last stored name. Inside ArcMap, a
    ''' value set through the setter is therefore replaced on the next read.
    ''' </summary>
    Public Shared Property MapElementName() As String
        Get
            Try
                Dim appType As System.Type = System.Type.GetTypeFromProgID("esriFramework.AppRef")
                Dim ao = System.Activator.CreateInstance(appType)
                Dim app As IApplication = CType(ao, IApplication)

                If TypeOf app Is IMxApplication Then
                    m_doc = CType(app.Document, IMxDocument)
                    m_map = m_doc.FocusMap
                    m_mapElementName = apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, m_map)
                End If
            Catch ex As Exception
            End Try
            Return m_mapElementName
        End Get
        Set(ByVal value As String)
            m_mapElementName = value
        End Set
    End Property
    Public Shared Property AhdFileName() As String
        Get
            Return m_ahdFileName
        End Get
        Set(ByVal value As String)
            m_ahdFileName = value
        End Set
    End Property
    Public Shared Property SaveMxdWarning() As Boolean
        Get
            Return m_saveMXDWarning
        End Get
        Set(ByVal value As Boolean)
            m_saveMXDWarning = value
        End Set
    End Property
    Public Shared Property AhGPToolsActive() As Boolean
        Get
            Return m_ahGPToolsActive
        End Get
        Set(ByVal value As Boolean)
            m_ahGPToolsActive = value
        End Set
    End Property
    ''' <summary>
    ''' Lazily finds and caches the framework extension. The lookup runs only while no manager is
    ''' cached and m_gpUtilities reports it is running inside an application. Once found, the same
    ''' instance is returned on later reads. The setter discards its value.
    ''' </summary>
    Public Shared Property ApProgMgrInMap() As ApProgworkMgr
        Get
            Dim app As ESRI.ArcGIS.Framework.IApplication
            If m_apProgMgr Is Nothing Then
                Try
                    If m_gpUtilities.InApplication Then
                        ' A failure to create the AppRef is swallowed and leaves app as Nothing.
                        ' TypeOf on Nothing is False, so the extension lookup is then skipped and
                        ' Nothing is returned.
                        Try
                            Dim appType As System.Type = System.Type.GetTypeFromProgID("esriFramework.AppRef")
                            Dim ao = System.Activator.CreateInstance(appType)
                            app = CType(ao, IApplication)

                        Catch ex As Exception
                        End Try
                        If TypeOf app Is IMxApplication Then
                            Dim uid As New ESRI.ArcGIS.esriSystem.UID
                            ' The extension is located by the identifier string placed in the UID
                            ' value, and the result is cast to ApProgworkMgr.
                            uid.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                            If TypeOf app Is IMxApplication Then
                                m_apProgMgr = DirectCast(app.FindExtensionByCLSID(uid), ApProgworkMgr)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Errors from the extension lookup are logged and the cached value is left as
                    ' it was.
                    Write2Log(ex.ToString, False, -1L, True, "")
                End Try
            End If
            Return m_apProgMgr
        End Get
        Set(ByVal value As ApProgworkMgr)

        End Set
    End Property

    ''' <summary>
    ''' Returns the cached manager and sets sConfigNodeName to the node name recorded for
    ''' configurationFileName. On any exception it logs the error and returns Nothing.
    ''' </summary>
    Public Shared Function GetProgMgrInMap(ByRef sConfigNodeName As String, ByVal configurationFileName As String) As ApProgworkMgr
        Try
            Dim configFileName As String

            m_apProgMgr = ApProgMgrInMap

            sConfigNodeName = ApConfig.ConfigNodeName(configurationFileName)
            ' AndAlso binds tighter than Or, so the file is reloaded when a manager exists and the
            ' recorded name is empty, or when the recorded name differs from the manager's own
            ' name. Case and surrounding spaces are ignored in the comparison. For example, "
            ' basin " matches "BASIN", so no reload happens.
            If m_apProgMgr IsNot Nothing AndAlso sConfigNodeName = "" Or
                Trim(UCase(sConfigNodeName)) <> Trim(UCase(m_apProgMgr.ConfigNodeName)) Then
                configFileName = ApConfig.AppPath + configurationFileName
                ' LoadXml reads the file from the application folder and returns the node name it
                ' loaded. That name overwrites the ByRef argument and is stored in htConfigs under
                ' the file name, so the next lookup finds it.
                sConfigNodeName = apProgMgr.LoadXml(configFileName)
                ApConfigBasic.HashtableAddValue(ApConfigWork.htConfigs, configurationFileName, sConfigNodeName)
            End If

        Catch ex As Exception
            Write2Log(ex.ToString, False, -1L, True, "")
            Return Nothing
        Finally
        End Try
        Return m_apProgMgr
    End Function

    ''' <moduleName>GetApLayer</moduleName>
    ''' <summary>Get an ApLayer in a configuration node  in the ConfigFile.
    ''' If the ApLayer object is not found, the tagname MUST be found in TemplateView
    ''' if it exists in ANY MapView, ANY ApLayer, it will be copied in the MapView</summary>
    ''' <param name="configNodeName"> indicates which ApPlugIn is calling</param>
    ''' <param name="mapElementName"> indicates which MapView is calling</param>
    ''' <param name="tagName"> indicates which tagName for the ApLayer being requested</param>
    ''' <param name="targetLocation">output resulting from the function evaluation</param>
    ''' <returns>ApLayer corresponding to the tagname</returns>
    ''' <remarks>targetLocation is changed as a side effect</remarks>
    Public Shared Function GetApLayer(ByRef apProgMgr As ApProgworkMgr, _
                                ByVal configNodeName As String, _
                                ByVal mapElementName As String, _
                                ByVal tagName As String, Optional ByRef targetLocation As String = "", _
                                Optional ByVal bUseDefaultTarget As Boolean = True, _
                                Optional ByVal LayerType As ApLayer.ApLayerType = 100, _
                                Optional ByVal ShapeType As ESRI.ArcGIS.Geometry.esriGeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                Optional ByVal HasZ As ApLayer.ApHas = False, _
                                Optional ByVal HasM As ApLayer.ApHas = False, _
                                Optional ByVal cApFields As ApFields = Nothing) As ApLayer
        ' The layer XML is looked up in the named MapView first and then in TemplateView. If it is
        ' missing and a LayerType was given, a new entry is created. The target location is then
        ' worked out and written back through the ByRef targetLocation, so the caller gets two
        ' results. Any exception returns Nothing, and targetLocation may already have been changed
        ' by then.
        Dim xmlNode As XmlNode
        Try
            'look for ApLayer//[@Name=.mapElementName]/ApLayer[@tagName...]
            Dim xrootPath As String
            Dim xnode As XmlNode
            Dim newApLayer As ApLayer
            Dim resultLayer As ApLayer

            'Get return value stored according to a mapElementName pair and a tagname
            If mapElementName = "" Then
                ' With no map element name, only the TemplateView section is searched for the tag.
                xmlNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode( _
                                                 "//" + configNodeName + "/TemplateView/ApLayers/ApLayer" + _
                                                 "[@TagName='" + tagName + "']")
            Else
                xmlNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode( _
                        "//" + configNodeName + "/" + K_MapViews + "/" + K_MapView + "[@TagName='" + mapElementName + "']/ApLayers/ApLayer" + _
                          "[@TagName='" + tagName + "']")
                ' A tag missing from the MapView falls back to the shared TemplateView entry.
                If xmlNode Is Nothing Then
                    xmlNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode( _
                                 "//" + configNodeName + "/TemplateView/ApLayers/ApLayer" + _
                                 "[@TagName='" + tagName + "']")
                End If
            End If

            ' The value 100 is the default that means no type was passed. Only an explicit type
            ' allows a missing layer to be created, and it is added under the ApLayers section of
            ' the MapView named by mapElementName.
            If (xmlNode Is Nothing) AndAlso (LayerType <> 100) Then
                'LayerType is not equal to the default (not set). So we will create the Template with correct LayerType and add it.
                xrootPath = K_RootNodeName + "/" + configNodeName + "/" + K_MapViews + "/" + _
                             K_MapView + "[@TagName='" + mapElementName + "']/ApLayers"
                xnode = ApProgMgr.XMLMgr.GetSectionNode(xrootPath, ApProgMgr.XMLMgr.XMLDoc)
                newApLayer = New ApLayer
                newApLayer.TagName = tagName
                newApLayer.Name = tagName
                newApLayer.LayerType = LayerType
                ' Shape type, Z, M and fields are set only for vector layers. Other types keep the
                ' ApLayer defaults.
                If LayerType = ApLayer.ApLayerType.ApVector Then
                    newApLayer.ShapeType = ShapeType
                    newApLayer.HasM = HasM
                    newApLayer.HasZ = HasZ
                    If cApFields IsNot Nothing Then newApLayer.Fields = cApFields
                End If
                ' The XML node built here is the one read back below, so a new layer goes through
                ' the same parsing as one that already exists.
                xmlNode = newApLayer.ToXMLNode(ApProgMgr.XMLMgr.XMLDoc, xnode, 1)
            End If
            'xmlNode represents all made as MapView ApLayer.
            resultLayer = ApProgMgr.GetApLayer(xmlNode, "TagName")
            ' No matching node and no LayerType gives no layer, and targetLocation is left
            ' untouched.
            If resultLayer Is Nothing Then
                Return Nothing
            End If
            ' When bUseDefaultTarget is False, the caller's targetLocation is kept as it was
            ' passed. Otherwise a layer without its own TargetLocation gets the manager's default
            ' location for its type.
            If bUseDefaultTarget Then
                If resultLayer.TargetLocation = "" Then
                    If resultLayer.LayerType = ApLayer.ApLayerType.ApVector Then
                        ' For example, "C:\Proj\" with map element "Basin" is trimmed to "C:\Proj"
                        ' and becomes "C:\Proj\Basin". "C:\Proj\basin" is left unchanged because
                        ' the suffix test ignores case.
                        targetLocation = ApProgMgr.GetVectorLocation(configNodeName, mapElementName)
                        If targetLocation.EndsWith("\") Then
                            targetLocation = Microsoft.VisualBasic.Left(targetLocation, Len(targetLocation) - 1)
                        End If
                        If mapElementName <> "" AndAlso Not targetLocation.ToLower.EndsWith("\" + mapElementName.ToLower) Then
                            targetLocation = targetLocation + "\" + mapElementName
                        End If
                    End If
                    If resultLayer.LayerType = ApLayer.ApLayerType.ApRaster Then
                        targetLocation = ApProgMgr.GetRasterLocation(configNodeName, mapElementName)
                        If targetLocation.EndsWith("\") Then
                            targetLocation = Microsoft.VisualBasic.Left(targetLocation, Len(targetLocation) - 1)
                        End If
                        ' Rasters also skip the map element subfolder when the location is a file
                        ' geodatabase. For example, "C:\Proj\Data.gdb" stays as it is.
                        If mapElementName <> "" AndAlso Not targetLocation.ToLower.EndsWith("\" + mapElementName.ToLower) _
                             AndAlso Not targetLocation.ToLower.EndsWith(".gdb") Then
                            targetLocation = targetLocation + "\" + mapElementName
                        End If
                    End If
                    ' Tables use the vector location but never get a map element subfolder; only a
                    ' trailing separator is removed.
                    If resultLayer.LayerType = ApLayer.ApLayerType.ApTable Then
                        targetLocation = ApProgMgr.GetVectorLocation(configNodeName, mapElementName)
                        If targetLocation.EndsWith("\") Then
                            targetLocation = Microsoft.VisualBasic.Left(targetLocation, Len(targetLocation) - 1)
                        End If
                    End If
                Else
                    'Get TargetLocation and Dataset from layer properties
                    targetLocation = resultLayer.TargetLocation
                    ' The layer's own location is joined with its dataset unless it already ends
                    ' with it. For example, "D:\Out\" with dataset "Hydro" gives "D:\Out\Hydro".
                    Dim targetDataset = resultLayer.TargetDataset
                    If targetLocation.EndsWith("\") Then
                        targetLocation = Microsoft.VisualBasic.Left(targetLocation, Len(targetLocation) - 1)
                    End If
                    If targetDataset <> "" AndAlso Not targetLocation.ToLower.EndsWith("\" + targetDataset.ToLower) Then
                        targetLocation = targetLocation + "\" + targetDataset
                    End If
                End If
            End If

            'Check if it's an output and if the targetLocation contains default else use the existing targetlocation.
            Dim sMXD As Boolean = False
            ' Only output layers whose location still holds the default marker are redirected.
            ' They go beside the saved map document, or else to the geoprocessing workspace.
            If Not resultLayer.ForInput AndAlso targetLocation.Contains(ApConfigWork.K_DefaultLocation) Then
                If ApProgMgrInMap IsNot Nothing Then
                    ' IsDocumentSaved decides which redirection applies. If no manager is found,
                    ' sMXD stays False and the workspace fallback below is used.
                    sMXD = apProgMgr.pUtils.IsDocumentSaved(apProgMgr.pApp, "", "", True)
                    If sMXD = True Then
                        Select Case resultLayer.LayerType
                            Case ApLayer.ApLayerType.ApVector
                                Dim sTemp As String
                                Dim sExtension As String
                                sTemp = apProgMgr.pUtils.GetMxdFullName(apProgMgr.pApp)
                                ' The vector location type picks the database extension: 0 gives a
                                ' personal geodatabase (.mdb), and any other value a file
                                ' geodatabase (.gdb).
                                Dim sLocationType As Integer = apProgMgr.GetLocationType(configNodeName, ApFramework.ApLayer.ApLayerType.ApVector)
                                If sLocationType = 0 Then
                                    sExtension = ".mdb"
                                Else
                                    sExtension = ".gdb"
                                End If
                                ' Replace swaps every ".mxd" in the path, ignoring case. For
                                ' example "C:\Work\Basin.mxd" becomes "C:\Work\Basin.gdb", or
                                ' "C:\Work\Basin.mdb" when the location type is 0.
                                sTemp = Replace(sTemp, ".mxd", sExtension, 1, -1, CompareMethod.Text)
                                ' With no map element name, the vector case exits here and leaves
                                ' targetLocation unchanged, still holding the default marker.
                                If mapElementName <> "" Then
                                    targetLocation = sTemp + "\" + mapElementName
                                Else
                                    Exit Select
                                End If
                            ' Tables also read the vector location type and use the database
                            ' beside the document itself, with no map element suffix.
                            Case ApLayer.ApLayerType.ApTable
                                Dim sTemp As String
                                Dim sExtension As String
                                sTemp = apProgMgr.pUtils.GetMxdFullName(apProgMgr.pApp)
                                Dim sLocationType As Integer = apProgMgr.GetLocationType(configNodeName, ApFramework.ApLayer.ApLayerType.ApVector)
                                If sLocationType = 0 Then
                                    sExtension = ".mdb"
                                Else
                                    sExtension = ".gdb"
                                End If
                                sTemp = Replace(sTemp, ".mxd", sExtension, 1, -1, CompareMethod.Text)
                                targetLocation = sTemp
                            ' A geodatabase-type raster location becomes the document path with
                            ' ".gdb" in place of ".mxd". Otherwise rasters go in the document's
                            ' folder, inside a subfolder named after the map element when one is
                            ' given. For example, "C:\Work\" with "Basin" gives "C:\Work\Basin".
                            Case ApLayer.ApLayerType.ApRaster
                                Dim iLocationType As Integer
                                iLocationType = apProgMgr.GetLocationType(configNodeName, ApFramework.ApLayer.ApLayerType.ApRaster)
                                Dim sExtension As String = ".gdb"
                                If iLocationType = ApLayer.ApWorkspaceType.ApGeodatabaseType Then
                                    Dim sLocation As String
                                    sLocation = apProgMgr.pUtils.GetMxdFullName(apProgMgr.pApp)
                                    targetLocation = Replace(sLocation, ".mxd", sExtension, 1, -1, CompareMethod.Text)
                                Else
                                    'On récupere le chemin du document 
                                    targetLocation = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                    If targetLocation.EndsWith("\") Then
                                        targetLocation = targetLocation.Substring(0, targetLocation.Length - 1)
                                    End If
                                    If mapElementName <> "" Then
                                        targetLocation = targetLocation + "\" + mapElementName
                                    End If
                                End If
                        End Select
                    End If
                End If
                ' An unsaved document, or no manager found, falls back to the geoprocessing
                ' Workspace setting.
                If sMXD = False Then
                    Select Case resultLayer.LayerType
                        Case ApLayer.ApLayerType.ApVector
                            ' An empty workspace leaves the vector or table location unchanged.
                            ' The raster case below instead copies the workspace even when it is
                            ' empty.
                            If m_gpUtilities.Workspace <> "" Then
                                targetLocation = m_gpUtilities.Workspace
                                If mapElementName <> "" Then
                                    targetLocation = targetLocation + "\" + mapElementName
                                End If
                            End If
                            Exit Select
                        Case ApLayer.ApLayerType.ApTable
                            If m_gpUtilities.Workspace <> "" Then
                                targetLocation = m_gpUtilities.Workspace
                            End If
                            Exit Select
                        Case ApLayer.ApLayerType.ApRaster
                            targetLocation = m_gpUtilities.Workspace
                            If m_gpUtilities.Workspace <> "" Then
                                If targetLocation.EndsWith("\") Then
                                    targetLocation = targetLocation.Substring(0, targetLocation.Length - 1)
                                End If
                                If mapElementName <> "" Then
                                    'Exclude the workspace is a geodatabase.
                                    Dim workspace As IWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace(m_gpUtilities.Workspace, 0)
                                    If workspace IsNot Nothing Then
                                        If workspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                                            targetLocation = targetLocation + "\" + mapElementName
                                        End If
                                    Else
                                        If Not targetLocation.ToLower.EndsWith(".gdb") And Not targetLocation.ToLower.EndsWith(".mdb") Then 'Exclude for geodatabase use
                                            targetLocation = targetLocation + "\" + mapElementName
                                        End If
                                    End If
                                End If
                            End If
                        Case Else
                    End Select
                End If
            End If
            ' The resolved layer is returned, and the location worked out above reaches the caller
            ' only through the ByRef targetLocation.
            Return resultLayer
        Catch ex As Exception
            Return Nothing
        Finally
            ' The node reference is cleared on every exit path, including after an exception.
            xmlNode = Nothing
        End Try
    End Function

End Class
