' Builds ArcGIS geoprocessing parameters and values (date, extent, spatial reference, derived
' raster and feature outputs) and maps ApLayer records to GP data types, feature-class domains and
' path-based parameter values. It also holds shared state for the GP tools and finds the
' ApProgworkMgr extension in the running ArcMap session. Each parameter builder creates a
' GPParameterClass, fills in name, display name, data type, value, direction and parameter type,
' and returns Nothing if any step throws. The value builders rely on the shared m_gpUtilities.
' GetProgMgrInMap goes through ApProgMgrInMap, which caches the extension in m_apProgMgr, and then
' reloads the configuration when the node name has changed.
Option Strict Off
Imports System
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports System.Windows.Forms

Partial Public Class ApConfigGP
    Inherits ApConfig

#Region "New Geoprocessing object"

    Public Shared Function GetGPParameterDate(ByVal paramName As String, ByVal displayName As String, _
                                         ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, _
                                         ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) _
                                         As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Try
            Dim gpParams As New ESRI.ArcGIS.Geoprocessing.GPParameter
            ' A fresh GPDate with no date assigned becomes the parameter's starting value, so the
            ' tool dialog opens with an empty date.
            Dim dateValue As ESRI.ArcGIS.Geodatabase.IGPDate = New ESRI.ArcGIS.Geodatabase.GPDate


            Dim date1 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
            date1.Name = paramName
            date1.DisplayName = displayName
            date1.DataType = New ESRI.ArcGIS.Geodatabase.GPDateType
            date1.Direction = direction
            date1.Value = dateValue
            date1.ParameterType = paramType
            Return date1
        Catch ex As System.Exception
            ' Any COM or property failure is swallowed here, so callers must test the result for
            ' Nothing before adding it to a parameter array.
            Return Nothing
        End Try
    End Function

    Public Shared Function GetGPParameterExtent(ByVal defaultValue As esriGPExtentEnum, ByVal paramName As String, ByVal displayName As String, _
                                            ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, _
                                            ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) _
                                            As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3

        Try
            Dim extent As IGPExtent = New ESRI.ArcGIS.Geodatabase.GPExtent
            ' Only the enum choice defines the default extent, because the envelope and spatial
            ' reference arguments are passed as Nothing.
            extent.SetExtent(defaultValue, Nothing, Nothing)

            Dim outputParam2 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
            outputParam2.Name = paramName
            outputParam2.DisplayName = displayName
            outputParam2.DataType = New ESRI.ArcGIS.Geodatabase.GPExtentType
            outputParam2.Value = extent
            outputParam2.Direction = direction
            outputParam2.ParameterType = paramType
            Return outputParam2
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function GetGPDataTypeFromApLayer(ByVal apLayer As ApLayer) As IGPDataType
        Dim datatype As IGPDataType
        Try
            ' Each supported layer kind maps to the matching layer or table-view GP type. Any
            ' other kind, or an exception, leaves datatype at Nothing.
            Select Case apLayer.LayerType
                Case ApLayer.ApLayerType.Raster
                    datatype = New GPRasterLayerType
                Case ApLayer.ApLayerType.FeatureClass
                    datatype = New GPFeatureLayerType
                Case ApLayer.ApLayerType.Table
                    datatype = New GPTableViewType
                Case ApLayer.ApLayerType.RasterCatalog
                    datatype = New GPRasterCatalogLayerType
                Case Else
                    datatype = Nothing
            End Select
        Catch ex As Exception
        End Try
        Return datatype
    End Function

    Public Shared Function GPDomainFromApLayer(ByVal apLayer As ApLayer) As IGPDomain
        Dim fcDomain As IGPFeatureClassDomain = Nothing

        Try
            ' Only feature-class layers get a domain. Rasters, tables and catalogs fall through,
            ' and the function returns Nothing for them.
            Select Case apLayer.LayerType
                Case ApLayer.ApLayerType.FeatureClass
                    fcDomain = New GPFeatureClassDomain
                    ' A layer declared as esriGeometryAny accepts four geometry types: line,
                    ' polygon, point and polyline. Any other shape type restricts input to that
                    ' single type.
                    If apLayer.ShapeType = esriGeometryType.esriGeometryAny Then
                        fcDomain.AddType(esriGeometryType.esriGeometryLine)
                        fcDomain.AddType(esriGeometryType.esriGeometryPolygon)
                        fcDomain.AddType(esriGeometryType.esriGeometryPoint)
                        fcDomain.AddType(esriGeometryType.esriGeometryPolyline)
                    Else
                        fcDomain.AddType(apLayer.ShapeType)
                    End If
            End Select
        Catch ex As Exception
        End Try
        Return fcDomain
    End Function

    Public Shared Function GPValueFromApLayer(ByVal apLayer As ApLayer,  ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection) As IGPValue
        Try
            Dim geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor()
            Select Case apLayer.LayerType
                Case ApLayer.ApLayerType.FeatureClass
                    ' The path is built as TargetLocation, then TargetDataset, then AliasName,
                    ' joined with backslashes. For example, "C:\data\hydro.gdb" with dataset
                    ' "Layers" and alias "Streams" gives "C:\data\hydro.gdb\Layers\Streams".
                    Dim targetDataset As String = apLayer.TargetLocation
                    If (apLayer.TargetDataset <> "") Then
                        If Not (targetDataset.EndsWith("\")) Then
                            targetDataset = targetDataset + "\" + apLayer.TargetDataset
                        Else
                            targetDataset = targetDataset + apLayer.TargetDataset
                        End If
                    End If
                    ' When both location and dataset are empty, the bare alias name is handed to
                    ' CreateParameterValue as the value text.
                    If (targetDataset = "") Then
                        Return m_gpUtilities.CreateParameterValue(apLayer.AliasName, New GPFeatureLayerType(), direction)
                    Else
                        If Not (targetDataset.EndsWith("\")) Then targetDataset = targetDataset + "\"
                        Return m_gpUtilities.CreateParameterValue(targetDataset + apLayer.AliasName, New GPFeatureLayerType(), direction)
                    End If
                Case ApLayer.ApLayerType.Raster
                    Dim targetDataset As String = apLayer.TargetLocation
                    If (apLayer.TargetDataset <> "") Then
                        ' Unlike the feature-class branch, the raster branch inserts the separator
                        ' without first checking for a trailing backslash.
                        targetDataset = targetDataset + "\" + apLayer.TargetDataset
                    End If
                    If (targetDataset = "") Then
                        Return m_gpUtilities.CreateParameterValue(apLayer.AliasName, New GPRasterLayerType(), direction)
                    Else
                        If Not (targetDataset.EndsWith("\")) Then targetDataset = targetDataset + "\"
                        Return m_gpUtilities.CreateParameterValue(targetDataset + apLayer.AliasName, New GPRasterLayerType(), direction)
                    End If
                ' Tables and raster catalogs get no value from this overload. The other overload
                ' does handle tables.
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Override if the targetLocation and apLayer.Targetlocation are different
    ''' </summary>
    Public Shared Function GPValueFromApLayer(ByVal targetLocation As String, ByRef apLayer As ApLayer, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection) As IGPValue
        ' An exception leaves the function without a Return, so it yields Nothing, the default for
        ' the reference return type.
        Try
            Dim layerType As ApLayer.ApLayerType = apLayer.LayerType
            ' The nested single-line If appends a backslash only to a non-empty location. For
            ' example, "D:\out" becomes "D:\out\", while "" stays empty.
            If targetLocation <> "" Then If Not targetLocation.EndsWith("\") Then targetLocation = targetLocation + "\"
            ' A location containing the default-location marker is cleared, so the value becomes
            ' just the alias name.
            If targetLocation.Contains(ApConfigWork.K_DefaultLocation) Then targetLocation = ""
            ' Because apLayer is ByRef and the location is written back, the caller's layer keeps
            ' the normalized location. With "D:\out" and alias "Basins", the layer stores
            ' "D:\out\" and the value text is "D:\out\Basins".
            apLayer.TargetLocation = targetLocation
            Select Case layerType
                Case ApLayer.ApLayerType.FeatureClass
                    Return m_gpUtilities.CreateParameterValue(targetLocation + apLayer.AliasName, New GPFeatureLayerType(), direction)
                Case ApLayer.ApLayerType.Raster
                    Return m_gpUtilities.CreateParameterValue(targetLocation + apLayer.AliasName, New GPRasterLayerType(), direction)
                Case ApLayer.ApLayerType.Table
                    Return m_gpUtilities.CreateParameterValue(targetLocation + apLayer.AliasName, New GPTableViewType(), direction)
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function GetGPParameterRasterTemp(ByVal paramName As String, ByVal name As String) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Try
            Dim gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
            gpParam.Name = paramName
            gpParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType
            ' The %scratchworkspace% geoprocessing variable is joined directly to name with no
            ' separator added. Name must therefore carry any leading backslash it needs.
            gpParam.Value = m_gpUtilities.CreateParameterValue("%scratchworkspace%" + name, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionInput)
            gpParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
            ' The parameter is marked as an input but typed as Derived, so the tool supplies it
            ' rather than the user. No display name is set on it.
            gpParam.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
            Return gpParam
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function GetGPParameterDerivedFeatureTypeClass(ByVal paramName As String, ByVal displayName As String) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Try
            Dim gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
            gpParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
            ' An empty GPFeatureLayer is the placeholder that the tool fills when it derives this
            ' output.
            gpParam.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer
            gpParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
            gpParam.DisplayName = displayName
            gpParam.Name = paramName
            gpParam.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
            Return gpParam
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function GetGPParameterSpatialReference(ByVal defaultSR As ESRI.ArcGIS.Geometry.ISpatialReference, ByVal paramName As String, _
                                                          ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, _
                                                          ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3

        Try
            Dim spatialrefValue As ESRI.ArcGIS.Geodatabase.IGPSpatialReference = New ESRI.ArcGIS.Geodatabase.GPSpatialReference
            ' The supplied spatial reference is wrapped in a GPSpatialReference so it can serve as
            ' the parameter's default value.
            spatialrefValue.SpatialReference = defaultSR

            Dim spatialref As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
            spatialref.Name = paramName
            spatialref.DisplayName = displayName
            spatialref.DataType = New ESRI.ArcGIS.Geodatabase.GPSpatialReferenceType
            spatialref.Value = spatialrefValue
            spatialref.Direction = direction
            spatialref.ParameterType = paramType
            Return spatialref
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "GP context and ap root window"

    ''' <summary>
    ''' These shared properties are plain accessors over static fields, so every caller in the
    ''' process sees and changes the same values.
    ''' </summary>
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
    ''' Gets the ProgWorkMgr extension in ArcMap, used for GP and customized Tools called in ArcMap
    ''' </summary>
    Public Shared Property ApProgMgrInMap() As ApProgworkMgr
        Get
            ' The lookup runs only while nothing is cached. A failed lookup leaves m_apProgMgr at
            ' Nothing, and the next read tries again.
            If m_apProgMgr Is Nothing Then
                Try
                    ' InApplication is true only when the code runs inside a host application, so
                    ' standalone geoprocessing never looks for the extension.
                    If m_gpUtilities.InApplication Then
                        Dim app As ESRI.ArcGIS.Framework.IApplication
                        Try
                            ' The AppRef ProgID yields the running application object. If creation
                            ' fails, app stays Nothing and the TypeOf checks below reject it.
                            app = CType(Activator.CreateInstance(System.Type.GetTypeFromProgID("esriFramework.AppRef")), ESRI.ArcGIS.Framework.IApplication)
                        Catch ex As Exception
                        End Try
                        If TypeOf app Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                            Dim cmdUID As ESRI.ArcGIS.esriSystem.UIDClass
                            cmdUID = New ESRI.ArcGIS.esriSystem.UIDClass()
                            ' The extension is located by its ProgID string set on the UID rather
                            ' than by a GUID.
                            cmdUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                            If TypeOf app Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                                m_apProgMgr = DirectCast(app.FindExtensionByCLSID(cmdUID), ApProgworkMgr)
                                ' The instance is also stored on ApConfigWork so other framework
                                ' code shares the same extension object.
                                ApConfigWork.pApProgMgr = m_apProgMgr
                            End If
                        End If
                    End If
                Catch ex As System.Exception
                    ' Failures are written to the log, and the property then returns whatever is
                    ' cached, possibly Nothing.
                    ApConfig.Write2Log(ex.ToString(), False, -1L, True, "", Nothing)
                End Try
            End If
            Return m_apProgMgr
        End Get
        Set(ByVal value As ApProgworkMgr)
        End Set
    End Property

    Public Shared Function GetProgMgrInMap(ByRef sConfigNodeName As String, ByVal configurationFileName As String) As ApProgworkMgr
        Try
            m_apProgMgr = ApConfigGP.ApProgMgrInMap
            ' sConfigNodeName is ByRef and first receives the node name recorded for this
            ' configuration file.
            sConfigNodeName = ApConfig.ConfigNodeName(configurationFileName)
            If m_apProgMgr IsNot Nothing Then
                ' The configuration is reloaded when the node name is empty, or when it differs
                ' from the extension's current node after trimming and upper-casing. For example,
                ' "HydroCfg " and "hydrocfg" count as equal and cause no reload.
                If sConfigNodeName = "" Or Trim(UCase(sConfigNodeName)) <> Trim(UCase(m_apProgMgr.ConfigNodeName)) Then
                    Dim cfgFileName As String = ApConfig.AppPath & configurationFileName
                    ' LoadXml reads the file found under AppPath and returns the node name
                    ' actually loaded, which replaces the caller's value.
                    sConfigNodeName = m_apProgMgr.LoadXml(cfgFileName)
                    ' The file-to-node mapping is recorded in htConfigs, so later ConfigNodeName
                    ' lookups for this file find the loaded node.
                    ApConfigWork.HashtableAddValue(ApConfigWork.htConfigs, configurationFileName, sConfigNodeName, False)
                    ApConfig.AppDebugLevel = m_apProgMgr.GetProgDebug(sConfigNodeName, "")
                End If
                ' A debug level still at 0 is read again from the extension for the resolved node,
                ' even when no reload happened.
                If ApConfig.AppDebugLevel = 0 Then ApConfig.AppDebugLevel = m_apProgMgr.GetProgDebug(sConfigNodeName, "")
            End If
            Return m_apProgMgr
        Catch ex As System.Exception
            ' After logging, the function falls off the end and returns Nothing.
            ApConfig.Write2Log(ex.ToString(), False, -1L, True, "", Nothing)
        End Try
    End Function

    Public Shared Property MapElementName() As String
        Get
            ' Each read re-queries ArcMap, so the name follows whichever map currently has focus.
            Dim app As ESRI.ArcGIS.Framework.IApplication
            Try
                app = CType(Activator.CreateInstance(System.Type.GetTypeFromProgID("esriFramework.AppRef")), ESRI.ArcGIS.Framework.IApplication)
                If TypeOf app Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                    ' m_doc and m_map are refreshed as side effects of reading this property.
                    m_doc = CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                    m_map = m_doc.FocusMap
                    ' The name comes from the utilities object of ApConfigWork.apProgMgr, so that
                    ' manager must already be set for this step to succeed.
                    m_mapElementName = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, m_map)
                End If
            Catch ex As Exception
            End Try
            ' Outside ArcMap, or after a failure, the getter returns the last stored name. A value
            ' assigned through the setter lasts only until the next successful read.
            Return m_mapElementName
        End Get
        Set(ByVal value As String)
            m_mapElementName = value
        End Set
    End Property

#End Region

End Class
