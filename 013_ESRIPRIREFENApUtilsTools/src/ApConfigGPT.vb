' The project's own geoprocessing helpers the tools call as ApConfigGP and ApConfigGPT (in the
' framework's namespace, where ApGetTSData names them), written from their callers: only the
' members the tools use. ApConfigGPT is ApConfigGP with the tools' own operations.
Imports System.IO
Imports Path = System.IO.Path
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Namespace Global.ESRI.PRIREFEN.ApFramework

    ''' <summary>Bits of ApConfigBasic.ProgDebugLevel the tools test.</summary>
    Public Enum gpDebug
        ''' <summary>
        ''' Each member is a single bit, so several can be set in one level and each is tested with
        ''' And.
        ''' </summary>
        gpWriteLog = 1
        gpShowDebug = 2
    End Enum

    Public Enum ProgDebug
        DebugFunctionTime = 1
        DebugUtility = 2
    End Enum

    Partial Public Class ApConfigGP
        Inherits ESRI.PRIREFEN.ApHydro.ApConfig

        ''' <summary>The toolbox category of the tools and commands.</summary>
        Public Const CATName As String = "ApUtils Tools"
        ''' <summary>
        ''' Shared, so one value is seen by every tool in the process; it starts True.
        ''' </summary>
        Public Shared bFirstTime As Boolean = True

        ''' <summary>True when the tool runs in the map application (the framework's manager holds a map).</summary>
        Public Shared ReadOnly Property IsArcMap() As Boolean
            Get
                ' False both when the framework has no program manager and when its manager has no
                ' map.
                Return ApProgMgrInMap IsNot Nothing
            End Get
        End Property

        ''' <summary>The framework's program manager when it is tied to a map, else Nothing.</summary>
        Public Shared ReadOnly Property ApProgMgrInMap() As ApProgworkMgr
            Get
                ' AndAlso stops before pMap is read when the manager is Nothing.
                If ApConfigWork.apProgMgr IsNot Nothing AndAlso ApConfigWork.apProgMgr.pMap IsNot Nothing Then Return ApConfigWork.apProgMgr
                Return Nothing
            End Get
        End Property

        ''' <summary>The map's program manager with the configuration file loaded (its node name returned), or Nothing outside a map.</summary>
        Public Shared Function GetProgMgrInMap(ByRef sConfigNodeName As String, ByVal configurationFileName As String) As ApProgworkMgr
            Dim pm As ApProgworkMgr = ApProgMgrInMap
            ' Outside a map this returns at once, leaving sConfigNodeName as the caller passed it
            ' and loading no configuration.
            If pm Is Nothing Then Return Nothing
            ' The configuration file is loaded only when XMLLoaded reports it absent, so repeated
            ' calls for the same file reuse the loaded one.
            If Not XMLLoaded(configurationFileName) Then initConfig(configurationFileName, True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            sConfigNodeName = ConfigNodeName(configurationFileName)
            Return pm
        End Function

        ''' <summary>The folder of this library, ending with a separator.</summary>
        Public Shared Function getExePath() As String
            ' GetDirectoryName drops the file name and any trailing separator, so one is appended:
            ' a library at C:\Tools\lib.dll gives C:\Tools\ and callers can add a file name
            ' directly.
            Return Path.GetDirectoryName(GetType(ApConfigGP).Assembly.Location) & Path.DirectorySeparatorChar
        End Function

        ''' <summary>The class id of the layer's type, in braces.</summary>
        Public Shared Function GetLayerTypeUID(ByVal pLayer As ILayer) As String
            ' Guid.ToString gives the hyphenated form without braces; it is uppercased and
            ' wrapped, giving {XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX}.
            Return "{" & pLayer.GetType().GUID.ToString().ToUpper() & "}"
        End Function

        ''' <summary>The layer configured under the tag (its target location returned), or Nothing.</summary>
        Public Shared Function GetApLayer(ByRef apProgMgr As ApProgworkMgr, ByVal configNodeName As String, ByVal mapElementName As String, ByVal tagName As String, ByRef targetLocation As String,
                                          Optional ByVal bForInput As Boolean = True, Optional ByVal LayerType As ApLayer.ApLayerType = ApLayer.ApLayerType.Undefined,
                                          Optional ByVal ShapeType As esriGeometryType = esriGeometryType.esriGeometryPoint, Optional ByVal HasZ As ApLayer.ApHas = ApLayer.ApHas.UnDefined,
                                          Optional ByVal HasM As ApLayer.ApHas = ApLayer.ApHas.UnDefined, Optional ByVal cApFields As ApFields = Nothing) As ApLayer
            ' Without a program manager, or with no layer of that tag under configNodeName, the
            ' result is Nothing and targetLocation is untouched.
            If apProgMgr Is Nothing Then Return Nothing
            Dim apLyr As ApLayer = apProgMgr.GetApLayerByTagName(tagName, "", configNodeName)
            If apLyr Is Nothing Then Return Nothing
            ' ForInput is set on the layer object the manager returns, and
            ' GetApLayersByGPValueCollection later takes its input or output branch from this
            ' flag.
            apLyr.ForInput = bForInput
            ' A layer without a target location leaves the caller's targetLocation as passed.
            If apLyr.TargetLocation IsNot Nothing Then targetLocation = apLyr.TargetLocation
            Return apLyr
        End Function

        ''' <summary>A parameter for the layer: its data type from the layer type, its value the layer (input) or its path (output).</summary>
        Public Shared Function GetGPParameterFromApLayer(ByVal targetLocation As String, ByVal apLayer As ApLayer, ByVal paramName As String, ByVal direction As esriGPParameterDirection,
                                                         ByVal paramType As esriGPParameterType, Optional ByVal initTool As Integer = 0) As IGPParameterEdit3
            Dim p As IGPParameterEdit3 = New GPParameter
            p.Name = paramName
            ' The description is shown when present, else the tag name.
            p.DisplayName = If(String.IsNullOrEmpty(apLayer.Desc), apLayer.TagName, apLayer.Desc)
            p.Direction = direction
            p.ParameterType = paramType
            p.Enabled = True
            Dim dt As IGPDataType
            ' Raster and table layers get raster-layer and table-view types; every other layer
            ' type, Undefined included, is treated as a feature layer.
            Select Case apLayer.LayerType
                Case ApLayer.ApLayerType.RasterLayer : dt = New GPRasterLayerType
                Case ApLayer.ApLayerType.TableLayer : dt = New GPTableViewType
                Case Else : dt = New GPFeatureLayerType
            End Select
            p.DataType = dt
            Dim sText As String = ""
            ' A nonzero initTool or an unnamed layer leaves the value empty. Inputs show the layer
            ' name; outputs join the target location, stripped of trailing slashes, with the name,
            ' so C:\out\ and rivers give C:\out\rivers. An output without a target location stays
            ' empty.
            If initTool = 0 AndAlso Not String.IsNullOrEmpty(apLayer.Name) Then
                If direction = esriGPParameterDirection.esriGPParameterDirectionInput Then
                    sText = apLayer.Name
                ElseIf Not String.IsNullOrEmpty(targetLocation) Then
                    sText = targetLocation.TrimEnd("\"c, "/"c) & "\" & apLayer.Name
                End If
            End If
            ' The value is built by the chosen data type from the text, so an empty text gives an
            ' empty value of that type.
            p.Value = dt.CreateValue(sText)
            Return p
        End Function

        Public Shared Function GetGPParameterStringDomain(ByVal gpDomain As IGPDomain, ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String,
                                                          ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit3
            Return NewParameter(New GPStringType, gpDomain, defaultValue, paramName, displayName, direction, paramType)
        End Function

        Public Shared Function GetGPParameterBoolean(ByVal gpDomain As IGPDomain, ByVal defaultValue As Boolean, ByVal paramName As String, ByVal displayName As String,
                                                     ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit3
            ' CStr turns the default into True or False, the same texts ReturnBooleanDomain uses
            ' as codes, so the default matches a domain entry.
            Return NewParameter(New GPBooleanType, gpDomain, CStr(defaultValue), paramName, displayName, direction, paramType)
        End Function

        ''' <summary>
        ''' Shared by the string and Boolean builders; the domain is attached as passed and the
        ''' value is created by the data type from sValue.
        ''' </summary>
        Private Shared Function NewParameter(ByVal dt As IGPDataType, ByVal gpDomain As IGPDomain, ByVal sValue As String, ByVal paramName As String, ByVal displayName As String,
                                             ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit3
            Dim p As IGPParameterEdit3 = New GPParameter
            p.Name = paramName
            p.DisplayName = displayName
            p.Direction = direction
            p.ParameterType = paramType
            p.Enabled = True
            p.DataType = dt
            p.Domain = gpDomain
            p.Value = dt.CreateValue(sValue)
            Return p
        End Function

        ''' <summary>A domain of the given texts (each its own name).</summary>
        Public Shared Function ReturnStringDomain(ByVal ParamArray values() As String) As IGPDomain
            ' ParamArray lets callers write ReturnStringDomain("A", "B"); each text becomes both
            ' code and shown name.
            Return ReturnStringCodeValueDomain(values)
        End Function

        Public Shared Function ReturnStringCodeValueDomain(ByVal values() As String) As IGPCodedValueDomain
            Dim d As IGPCodedValueDomain = New GPCodedValueDomain
            For Each s As String In values
                d.AddStringCode(s, s)
            Next
            Return d
        End Function

        ''' <summary>A domain of True and False, named by the two texts.</summary>
        Public Shared Function ReturnBooleanDomain(ByVal trueString As String, ByVal falseString As String) As IGPDomain
            Dim d As IGPCodedValueDomain = New GPCodedValueDomain
            ' The codes are always the texts True and False; only the shown names come from the
            ' arguments.
            d.AddStringCode("True", trueString)
            d.AddStringCode("False", falseString)
            Return d
        End Function

        ''' <summary>
        ''' Binds each ApLayer (keyed by tag name) to the layer, table or dataset its value names: a
        ''' layer of the map by name, else a dataset by path. Inputs must hold the fields that must
        ''' exist (fields to create are added); an output feature class is opened, or created with
        ''' the layer's fields, shape, Z/M and the spatial reference. Problems go to exMessage.
        ''' </summary>
        Public Shared Function GetApLayersByGPValueCollection(ByRef apProgMgr As ApProgworkMgr, ByVal configNodeName As String, ByVal mapElementName As String, ByRef apLayers As ApLayers,
                                                              ByVal gpValues As Hashtable, ByRef exMessage As String, Optional ByRef spRef As ISpatialReference = Nothing,
                                                              Optional ByRef exWarning As String = "", Optional ByVal bCleanupFC As Boolean = False) As ApLayers
            ' exMessage is cleared once and then appended to for every layer, so one call reports
            ' all problems together instead of stopping at the first.
            exMessage = ""
            Dim gpUtil As IGPUtilities2 = New GPUtilities
            For Each kv As KeyValuePair(Of String, ApLayer) In apLayers
                Dim apLyr As ApLayer = kv.Value
                ' Values are looked up by tag name; a layer with no value or an empty text is
                ' skipped and keeps its earlier pLayer, pTable and name.
                Dim gpValue As IGPValue = TryCast(gpValues(apLyr.TagName), IGPValue)
                Dim sText As String = If(gpValue Is Nothing, "", gpValue.GetAsText())
                If sText = "" Then Continue For
                Dim pTable As ITable = Nothing
                If apLyr.ForInput Then
                    ' Input lookup order: a map layer by name first, then, for raster layers, a
                    ' raster file by path, else a feature class and then a plain table by path.
                    Dim pLayer As ILayer = gpUtil.FindMapLayer(sText)
                    If pLayer Is Nothing Then
                        If apLyr.LayerType = ApLayer.ApLayerType.RasterLayer Then
                            If File.Exists(sText) Then
                                Dim rl As IRasterLayer = New RasterLayer
                                rl.CreateFromFilePath(sText)
                                pLayer = rl
                            End If
                        Else
                            ' Open failures are swallowed so the next way can be tried; only when
                            ' every way fails is the layer reported below.
                            Try
                                pTable = TryCast(gpUtil.OpenFeatureClassFromString(sText), ITable)
                            Catch
                            End Try
                            Try
                                If pTable Is Nothing Then pTable = gpUtil.OpenTableFromString(sText)
                            Catch
                            End Try
                            ' Only a feature class is wrapped in a new feature layer named after
                            ' the file's base name; a plain table keeps pLayer Nothing.
                            If TypeOf pTable Is IFeatureClass Then
                                Dim fl As IFeatureLayer = New FeatureLayer
                                fl.FeatureClass = CType(pTable, IFeatureClass)
                                fl.Name = Path.GetFileNameWithoutExtension(sText)
                                pLayer = fl
                            End If
                        End If
                    End If
                    ' A raster path that does not exist, or a path neither opener accepts, ends
                    ' here with a message and no binding.
                    If pLayer Is Nothing AndAlso pTable Is Nothing Then
                        exMessage &= "Cannot open " & sText & " for " & apLyr.TagName & ". "
                        Continue For
                    End If
                    ' For a feature layer the feature class doubles as the table, so its fields
                    ' are checked too; raster layers leave pTable Nothing and are not checked.
                    If TypeOf pLayer Is IFeatureLayer Then pTable = CType(CType(pLayer, IFeatureLayer).FeatureClass, ITable)
                    apLyr.pLayer = pLayer
                    apLyr.Name = If(pLayer IsNot Nothing, pLayer.Name, CType(pTable, IDataset).Name)
                    ' TargetLocation becomes the workspace path of the opened data; for a raster
                    ' layer it keeps its earlier value.
                    If pTable IsNot Nothing Then apLyr.TargetLocation = CType(pTable, IDataset).Workspace.PathName
                Else
                    ' Outputs are split into folder and base name: C:\out\rivers.shp gives
                    ' TargetLocation C:\out and Name rivers.
                    apLyr.TargetLocation = Path.GetDirectoryName(sText)
                    apLyr.TargetDataset = ""
                    apLyr.Name = Path.GetFileNameWithoutExtension(sText)
                    ' Raster outputs stop after naming: nothing is created and pTable is not
                    ' assigned for them.
                    If apLyr.LayerType = ApLayer.ApLayerType.RasterLayer Then Continue For
                    ' CreateDirectory does nothing when the folder exists and creates any missing
                    ' parents.
                    Directory.CreateDirectory(apLyr.TargetLocation)
                    ' Vector outputs always go to a shapefile workspace on that folder, whatever
                    ' the path's extension.
                    Dim fws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(apLyr.TargetLocation, 0), IFeatureWorkspace)
                    Dim pFC As IFeatureClass = Nothing
                    ' An existing feature class of that name is reused as it is; only a missing
                    ' one is created, with spRef as its spatial reference.
                    If CType(fws, IWorkspace2).NameExists(esriDatasetType.esriDTFeatureClass, apLyr.Name) Then pFC = fws.OpenFeatureClass(apLyr.Name)
                    If pFC Is Nothing Then pFC = CreateFeatureClass(fws, apLyr, spRef)
                    Dim fl As IFeatureLayer = New FeatureLayer
                    fl.FeatureClass = pFC
                    fl.Name = apLyr.Name
                    apLyr.pLayer = fl
                    pTable = CType(pFC, ITable)
                End If
                apLyr.pTable = pTable
                ' Field messages are appended after any open messages; for outputs this also
                ' covers a reused feature class, whose missing create-or-check fields are added
                ' here.
                If pTable IsNot Nothing Then exMessage &= CheckFields(pTable, apLyr)
            Next
            Return apLayers
        End Function

        ' Fields that must exist and are missing are reported; fields to create when missing are added.
        Private Shared Function CheckFields(ByVal pTable As ITable, ByVal apLyr As ApLayer) As String
            Dim sMsg As String = ""
            ' A layer without configured fields yields an empty message.
            If apLyr.Fields Is Nothing Then Return sMsg
            For Each f As ApField In apLyr.Fields.Values
                ' FindField returns a negative index for a missing name; present fields need
                ' nothing more.
                If pTable.FindField(f.Name) >= 0 Then Continue For
                ' Missing E_CheckOrCreate fields are added to the table, missing E_Yes fields are
                ' reported, and any other setting ignores the absence.
                If f.MustExist = ApField.ApFieldMustExist.E_CheckOrCreate Then
                    pTable.AddField(NewField(f))
                ElseIf f.MustExist = ApField.ApFieldMustExist.E_Yes Then
                    sMsg &= "Field " & f.Name & " not found in " & apLyr.Name & ". "
                End If
            Next
            Return sMsg
        End Function

        Private Shared Function NewField(ByVal f As ApField) As IField
            Dim fe As IFieldEdit = New Field
            fe.Name_2 = f.Name
            fe.Type_2 = f.FieldType
            ' Only string fields get a length: the configured width when positive, else 50; other
            ' types keep the field defaults.
            If f.FieldType = esriFieldType.esriFieldTypeString Then fe.Length_2 = If(f.FieldWidth > 0, f.FieldWidth, 50)
            Return fe
        End Function

        Private Shared Function CreateFeatureClass(ByVal fws As IFeatureWorkspace, ByVal apLyr As ApLayer, ByVal spRef As ISpatialReference) As IFeatureClass
            Dim flds As IFieldsEdit = New Fields
            Dim oid As IFieldEdit = New Field
            ' The OBJECTID field comes first, then Shape, then the configured fields in their
            ' collection order.
            oid.Name_2 = "OBJECTID"
            oid.Type_2 = esriFieldType.esriFieldTypeOID
            flds.AddField(oid)
            Dim gd As IGeometryDefEdit = New GeometryDef
            gd.GeometryType_2 = apLyr.ShapeType
            ' Z and M are enabled only for E_Has; UnDefined and any other value create a class
            ' without them.
            gd.HasZ_2 = (apLyr.HasZ = ApLayer.ApHas.E_Has)
            gd.HasM_2 = (apLyr.HasM = ApLayer.ApHas.E_Has)
            ' Without spRef the geometry definition gets no spatial reference set here.
            If spRef IsNot Nothing Then gd.SpatialReference_2 = spRef
            Dim shp As IFieldEdit = New Field
            shp.Name_2 = "Shape"
            shp.Type_2 = esriFieldType.esriFieldTypeGeometry
            shp.GeometryDef_2 = gd
            flds.AddField(shp)
            If apLyr.Fields IsNot Nothing Then
                For Each f As ApField In apLyr.Fields.Values
                    flds.AddField(NewField(f))
                Next
            End If
            ' The shape field name passed must match the Shape field added above; no class or
            ' extension IDs are given.
            Return fws.CreateFeatureClass(apLyr.Name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        End Function

        ''' <summary>
        ''' The rows of the cursor as a data cart: a DataCart element with one DataItem a row and one
        ''' element a field (geometry left out). With bSaveXML the cart is also saved in the folder sPath.
        ''' </summary>
        Public Shared Function DataCartCursor2XML(ByVal pCursor As ICursor, ByVal bSaveXML As Boolean, ByVal sPath As String) As String
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.AppendChild(doc.CreateElement("DataCart"))
            ' The cursor is read to its end, so it is exhausted when this returns.
            Dim pRow As IRow = pCursor.NextRow()
            Do While pRow IsNot Nothing
                Dim item As XmlElement = root.AppendChild(doc.CreateElement("DataItem"))
                For i As Integer = 0 To pRow.Fields.FieldCount - 1
                    Dim fld As IField = pRow.Fields.Field(i)
                    ' Geometry fields are skipped; every other field becomes a child element, in
                    ' field order.
                    If fld.Type = esriFieldType.esriFieldTypeGeometry Then Continue For
                    ' EncodeLocalName escapes characters not allowed in XML names, so a field
                    ' named AREA KM becomes AREA_x0020_KM. Null and DBNull give empty text; other
                    ' values go through CStr, which formats numbers and dates in the current
                    ' culture.
                    item.AppendChild(doc.CreateElement(XmlConvert.EncodeLocalName(fld.Name))).InnerText = If(IsDBNull(pRow.Value(i)) OrElse pRow.Value(i) Is Nothing, "", CStr(pRow.Value(i)))
                Next
                pRow = pCursor.NextRow()
            Loop
            If bSaveXML Then
                Directory.CreateDirectory(sPath)
                ' The file name carries the time to the second, so two saves within one second to
                ' the same folder write the same file.
                doc.Save(Path.Combine(sPath, "DataCart" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".xml"))
            End If
            ' The XML is returned whether or not it was saved; an empty cursor gives <DataCart />.
            Return doc.OuterXml
        End Function

        ''' <summary>
        ''' Writes to each point the value of the time series (FEATUREID = the point's HYDROID, VARID,
        ''' TSTIME) into the value field, and the time into the description field; points without a
        ''' value get Null. Problems go to sErr.
        ''' </summary>
        Public Shared Sub SetTSValue2Points(ByVal pPointFC As IFeatureClass, ByVal pTSTable As ITable, ByVal iVarID As Integer, ByVal dtTime As DateTime, ByRef sErr As String,
                                            ByVal sValueField As String, ByVal sDescField As String)
            Try
                Dim iFeat As Integer = pTSTable.FindField("FEATUREID"), iVar As Integer = pTSTable.FindField("VARID")
                Dim iTime As Integer = pTSTable.FindField("TSTIME"), iVal As Integer = pTSTable.FindField("TSVALUE")
                ' Any missing time series field stops the routine with sErr set before any point
                ' is changed.
                If iFeat < 0 OrElse iVar < 0 OrElse iTime < 0 OrElse iVal < 0 Then sErr = "The time series table needs FEATUREID, VARID, TSTIME and TSVALUE." : Return
                Dim iHydroID As Integer = pPointFC.FindField("HYDROID")
                Dim iPVal As Integer = pPointFC.FindField(sValueField), iPDesc As Integer = pPointFC.FindField(sDescField)
                ' HYDROID and the value field are required; the description field is optional and
                ' skipped when absent.
                If iHydroID < 0 OrElse iPVal < 0 Then sErr = "The points need HYDROID and " & sValueField & "." : Return
                Dim values As New Dictionary(Of String, Object)
                Dim qf As IQueryFilter = New QueryFilter
                ' Only VARID is filtered in the query; the time is compared in code, where CDate
                ' must equal dtTime exactly, to the tick.
                qf.WhereClause = "VARID = " & iVarID
                Dim cur As ICursor = pTSTable.Search(qf, False)
                Dim r As IRow = cur.NextRow()
                Do While r IsNot Nothing
                    ' Values are keyed by the text of FEATUREID; a later row for the same feature
                    ' at the same time replaces an earlier one.
                    If Not IsDBNull(r.Value(iTime)) AndAlso CDate(r.Value(iTime)) = dtTime Then values(CStr(r.Value(iFeat))) = r.Value(iVal)
                    r = cur.NextRow()
                Loop
                ' The update cursor covers every feature, so each point is written once whether or
                ' not it has a value.
                Dim fcur As IFeatureCursor = pPointFC.Update(Nothing, False)
                Dim f As IFeature = fcur.NextFeature()
                Do While f IsNot Nothing
                    Dim v As Object = Nothing
                    ' Matching compares texts, so HYDROID and FEATUREID must convert to the same
                    ' string; an integer 12 and a double 12 both give 12.
                    If values.TryGetValue(CStr(f.Value(iHydroID)), v) Then
                        f.Value(iPVal) = v
                        ' The time is written in the sortable pattern yyyy-MM-ddTHH:mm:ss.
                        If iPDesc >= 0 Then f.Value(iPDesc) = dtTime.ToString("s")
                    Else
                        ' Points without a matching value are cleared, so values from an earlier
                        ' call do not remain.
                        f.Value(iPVal) = DBNull.Value
                        If iPDesc >= 0 Then f.Value(iPDesc) = DBNull.Value
                    End If
                    fcur.UpdateFeature(f)
                    f = fcur.NextFeature()
                Loop
            Catch ex As Exception
                ' Errors are reported through sErr instead of being thrown; the caller must check
                ' it.
                sErr = "SetTSValue2Points: " & ex.Message
            End Try
        End Sub

    End Class

    Partial Public Class ApConfigGPT
        Inherits ApConfigGP

        ''' <summary>How the water level at a confluence is taken from the rivers flowing in.</summary>
        Public Enum WaterLevelOpType
            ''' <summary>
            ''' WLVL_NONE, like any value outside this list, takes the first level in line order
            ''' (see CombineLevels).
            ''' </summary>
            WLVL_NONE = 0
            WLVL_MAX = 1
            WLVL_MIN = 2
            WLVL_AVERAGE = 3
        End Enum

        ' One river line: its vertices, their distances along it, and the levels found.
        Private Class RiverLine
            ''' <summary>
            ''' An ID of 0 stands for none: the transfer step links no line through a zero
            ''' NextDownID, and a field missing from the class leaves both IDs 0.
            ''' </summary>
            Public OID, HydroID, NextDownID As Integer
            Public Pts As New List(Of IPoint)
            ''' <summary>
            ''' Meas holds the planar distance from the first vertex to each vertex, so Meas(0) is 0
            ''' and it grows with the vertex index.
            ''' </summary>
            Public Meas As New List(Of Double)
            ''' <summary>
            ''' Keyed by distance along the line with the level as value; the keys stay sorted, and
            ''' a second gauge at the same distance replaces the first.
            ''' </summary>
            Public Gauges As New SortedList(Of Double, Double)
            Public Desc As String = ""
            ''' <summary>
            ''' NaN marks an end level not yet known; the transfer step tests for it.
            ''' </summary>
            Public FromZ As Double = Double.NaN, ToZ As Double = Double.NaN
            ''' <summary>
            ''' One level per vertex, parallel to Pts and Meas; Nothing until a level is found.
            ''' </summary>
            Public VertexZ As Double()
            Public ReadOnly Property Length As Double
                Get
                    ' Needs at least one measure; lines with fewer than two vertices are never
                    ' kept, so every stored line has one.
                    Return Meas(Meas.Count - 1)
                End Get
            End Property
        End Class

        ' The distance of the point from the segment a-b and the distance along it of its nearest place.
        Private Shared Function ProjectOnSegment(ByVal p As IPoint, ByVal a As IPoint, ByVal b As IPoint, ByRef dAlong As Double) As Double
            ' t is the position of the perpendicular foot along a-b, clamped to 0..1 so the
            ' nearest place stays on the segment; a zero-length segment uses a. Example: a (0,0),
            ' b (10,0), p (4,3) gives t 0.4, dAlong 4 and distance 3; p (12,1) clamps t to 1,
            ' dAlong 10, distance about 2.24.
            Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y, len2 As Double = dx * dx + dy * dy
            Dim t As Double = If(len2 = 0, 0, Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / len2)))
            dAlong = t * Math.Sqrt(len2)
            Return Math.Sqrt((a.X + t * dx - p.X) ^ 2 + (a.Y + t * dy - p.Y) ^ 2)
        End Function

        ' The level at distance m along the line, linear between the gauges and level beyond them.
        Private Shared Function LevelAt(ByVal g As SortedList(Of Double, Double), ByVal m As Double) As Double
            ' Before the first gauge the first level holds, after the last the last level holds.
            ' Example: level 100 at 20 and 94 at 80 give 100 at 10, 97 at 50 and 94 at 90. At
            ' least one gauge is needed; keys are unique, so no division by zero.
            If m <= g.Keys(0) Then Return g.Values(0)
            For i As Integer = 1 To g.Count - 1
                If m <= g.Keys(i) Then Return g.Values(i - 1) + (g.Values(i) - g.Values(i - 1)) * (m - g.Keys(i - 1)) / (g.Keys(i) - g.Keys(i - 1))
            Next
            Return g.Values(g.Count - 1)
        End Function

        ''' <summary>
        ''' Makes 3D river lines (Z the water level, M the distance along the line) from 2D lines and
        ''' gauge points: a point within (1 - dSnapFraction) of its nearest line's length from it
        ''' gives that line a level at its place; levels run linearly between gauges. Lines without a
        ''' gauge take their levels from the raster at their vertices, else (with bTransfer) from
        ''' their neighbours: the start from the rivers flowing in (by iWaterLevelType), the end from
        ''' the river downstream. FROMZ/TOZ (and their place as a fraction of the length) are written
        ''' to the 2D lines, the 3D lines to the output layer. Returns the new features' IDs.
        ''' </summary>
        Public Shared Function Make3DLine(ByVal pLine2D As IFeatureLayer, ByVal pLine3D As IFeatureLayer, ByVal pPoints As IFeatureLayer, ByVal sValueField As String, ByVal pRasterLayer As IRasterLayer,
                                          ByVal sHydroIDField As String, ByVal sNextDownIDField As String, ByVal iWaterLevelType As Integer, ByVal bTransfer As Boolean, ByVal dSnapFraction As Double,
                                          ByVal message As IGPMessages, ByRef sError As String, Optional ByVal iDebugLevel As Integer = 0) As List(Of Integer)
            Dim oids As New List(Of Integer)
            Try
                Dim fc As IFeatureClass = pLine2D.FeatureClass
                ' A missing HydroID or NextDownID field leaves the IDs 0, so such lines take no
                ' part in the transfer step.
                Dim iHID As Integer = fc.FindField(sHydroIDField), iNDID As Integer = fc.FindField(sNextDownIDField)
                Dim lines As New List(Of RiverLine)
                Dim cur As IFeatureCursor = fc.Search(Nothing, False)
                Dim f As IFeature = cur.NextFeature()
                Do While f IsNot Nothing
                    Dim rl As New RiverLine With {.OID = f.OID}
                    If iHID >= 0 AndAlso Not IsDBNull(f.Value(iHID)) Then rl.HydroID = CInt(f.Value(iHID))
                    If iNDID >= 0 AndAlso Not IsDBNull(f.Value(iNDID)) Then rl.NextDownID = CInt(f.Value(iNDID))
                    Dim pc As IPointCollection = CType(f.Shape, IPointCollection)
                    For i As Integer = 0 To pc.PointCount - 1
                        rl.Pts.Add(pc.Point(i))
                        ' Measures use X and Y only; vertices (0,0), (3,4), (3,10) give 0, 5 and
                        ' 11.
                        rl.Meas.Add(If(i = 0, 0, rl.Meas(i - 1) + Math.Sqrt((pc.Point(i).X - pc.Point(i - 1).X) ^ 2 + (pc.Point(i).Y - pc.Point(i - 1).Y) ^ 2)))
                    Next
                    ' Lines with fewer than two vertices have no segment for a gauge to snap to
                    ' and are left out.
                    If rl.Pts.Count > 1 Then lines.Add(rl)
                    f = cur.NextFeature()
                Loop
                ' With no usable line the result is an empty list and sError is set.
                If lines.Count = 0 Then sError = "No lines in " & pLine2D.Name & "." : Return oids

                ' the gauges, each on its nearest line
                Dim pfc As IFeatureClass = pPoints.FeatureClass
                Dim iVal As Integer = pfc.FindField(sValueField), iDesc As Integer = pfc.FindField("TSDESC")
                cur = pfc.Search(Nothing, False)
                f = cur.NextFeature()
                Do While f IsNot Nothing
                    ' Points with a Null value are not gauges.
                    If Not IsDBNull(f.Value(iVal)) AndAlso f.Value(iVal) IsNot Nothing Then
                        Dim p As IPoint = CType(f.Shape, IPoint)
                        ' Every segment of every line is tested; with strict less-than the first
                        ' line found wins a tie.
                        Dim best As RiverLine = Nothing, bestD As Double = Double.MaxValue, bestM As Double = 0
                        For Each rl As RiverLine In lines
                            For i As Integer = 1 To rl.Pts.Count - 1
                                Dim along As Double
                                Dim d As Double = ProjectOnSegment(p, rl.Pts(i - 1), rl.Pts(i), along)
                                If d < bestD Then bestD = d : best = rl : bestM = rl.Meas(i - 1) + along
                            Next
                        Next
                        ' The tolerance scales with the nearest line's length: with dSnapFraction
                        ' 0.9 a 1000-long line accepts points within 100. A fraction of 1 accepts
                        ' only points on the line, above 1 none.
                        If best IsNot Nothing AndAlso bestD <= (1 - dSnapFraction) * best.Length Then
                            ' bestM is the distance along the line to the foot of the point, the
                            ' key LevelAt interpolates on.
                            best.Gauges(bestM) = CDbl(f.Value(iVal))
                            ' The line keeps the first non-empty TSDESC among its gauges, in
                            ' cursor order.
                            If iDesc >= 0 AndAlso best.Desc = "" AndAlso Not IsDBNull(f.Value(iDesc)) Then best.Desc = CStr(f.Value(iDesc))
                        End If
                    End If
                    f = cur.NextFeature()
                Loop

                ' levels: gauges, then the raster, then the neighbours
                Dim r2 As IRaster2 = If(pRasterLayer Is Nothing, Nothing, TryCast(pRasterLayer.Raster, IRaster2))
                For Each rl As RiverLine In lines
                    ' Gauged lines get every vertex interpolated from their gauges; the raster is
                    ' used only for lines with none.
                    If rl.Gauges.Count > 0 Then
                        rl.VertexZ = rl.Meas.Select(Function(m) LevelAt(rl.Gauges, m)).ToArray()
                    ElseIf r2 IsNot Nothing Then
                        rl.VertexZ = rl.Pts.Select(Function(p) RasterValue(r2, p)).ToArray()
                        ' A single vertex outside the raster or without a value discards all
                        ' raster levels for the line, leaving it for the transfer step.
                        If rl.VertexZ.Any(Function(z) Double.IsNaN(z)) Then rl.VertexZ = Nothing
                    End If
                    ' End levels are the first and last vertex levels; lines still without levels
                    ' keep NaN ends.
                    If rl.VertexZ IsNot Nothing Then rl.FromZ = rl.VertexZ(0) : rl.ToZ = rl.VertexZ(rl.VertexZ.Length - 1)
                Next
                If bTransfer Then
                    Dim changed As Boolean = True
                    ' Passes repeat until one fills no line, so levels spread along chains of
                    ' ungauged lines. Each pass visits only lines still without levels and each
                    ' line is filled once, so the loop ends; a line filled earlier in a pass can
                    ' already feed a later one in that pass.
                    Do While changed
                        changed = False
                        For Each rl As RiverLine In lines.Where(Function(l) l.VertexZ Is Nothing)
                            ' Upstream levels are the known end levels of lines whose NextDownID
                            ' is this line's HydroID.
                            Dim ups As List(Of Double) = lines.Where(Function(u) u.NextDownID = rl.HydroID AndAlso u.HydroID <> 0 AndAlso Not Double.IsNaN(u.ToZ)).Select(Function(u) u.ToZ).ToList()
                            ' The downstream line is the one whose HydroID is this NextDownID; its
                            ' FromZ may still be NaN.
                            Dim down As RiverLine = lines.FirstOrDefault(Function(d) d.HydroID = rl.NextDownID AndAlso rl.NextDownID <> 0)
                            Dim fz As Double = If(ups.Count = 0, Double.NaN, CombineLevels(ups, iWaterLevelType))
                            Dim tz As Double = If(down Is Nothing, Double.NaN, down.FromZ)
                            ' One missing side makes the line flat at the other's level; with both
                            ' missing the line waits for a later pass. Example: upstream ends 12
                            ' and 10 with WLVL_MAX give 12, a downstream start of 8 gives 8, and
                            ' on a 200-long line the vertex at 50 gets 12 + (8 - 12) * 0.25 = 11.
                            If Double.IsNaN(fz) Then fz = tz
                            If Double.IsNaN(tz) Then tz = fz
                            If Double.IsNaN(fz) Then Continue For
                            rl.FromZ = fz : rl.ToZ = tz
                            Dim len As Double = rl.Length
                            rl.VertexZ = rl.Meas.Select(Function(m) fz + (tz - fz) * If(len = 0, 0, m / len)).ToArray()
                            changed = True
                        Next
                    Loop
                End If

                ' write the 2D levels and the 3D lines
                Dim iFZ As Integer = fc.FindField("FROMZ"), iFZP As Integer = fc.FindField("FROMZPCT"), iTZ As Integer = fc.FindField("TOZ"), iTZP As Integer = fc.FindField("TOZPCT")
                Dim ofc As IFeatureClass = pLine3D.FeatureClass
                Dim oFZ As Integer = ofc.FindField("FROMZ"), oTZ As Integer = ofc.FindField("TOZ"), oDesc As Integer = ofc.FindField("TSDESC")
                For Each rl As RiverLine In lines
                    ' A line still without levels gets a warning and no 3D feature.
                    If rl.VertexZ Is Nothing Then
                        message.AddWarning("No water level for line " & rl.OID & ".")
                        Continue For
                    End If
                    ' The 2D feature is fetched again by its OID to write the end levels back.
                    Dim f2 As IFeature = fc.GetFeature(rl.OID)
                    If iFZ >= 0 Then f2.Value(iFZ) = rl.FromZ
                    If iTZ >= 0 Then f2.Value(iTZ) = rl.ToZ
                    ' The percentages are the first and last gauge distances over the length, so
                    ' gauges at 20 and 80 on a 200-long line give 0.1 and 0.4; ungauged lines get
                    ' 0 and 1.
                    If iFZP >= 0 Then f2.Value(iFZP) = If(rl.Gauges.Count > 0, rl.Gauges.Keys(0) / rl.Length, 0)
                    If iTZP >= 0 Then f2.Value(iTZP) = If(rl.Gauges.Count > 0, rl.Gauges.Keys(rl.Gauges.Count - 1) / rl.Length, 1)
                    f2.Store()
                    Dim pl As IPointCollection = New Polyline
                    ' Z and M awareness is set before points are added so their Z and M are kept.
                    CType(pl, IZAware).ZAware = True
                    CType(pl, IMAware).MAware = True
                    For i As Integer = 0 To rl.Pts.Count - 1
                        Dim p As IPoint = New ESRI.ArcGIS.Geometry.Point
                        ' Each 3D vertex keeps the 2D position, takes its level as Z and its
                        ' distance along the line as M.
                        p.X = rl.Pts(i).X : p.Y = rl.Pts(i).Y : p.Z = rl.VertexZ(i) : p.M = rl.Meas(i)
                        pl.AddPoint(p)
                    Next
                    Dim nf As IFeature = ofc.CreateFeature()
                    nf.Shape = CType(pl, IGeometry)
                    If oFZ >= 0 Then nf.Value(oFZ) = rl.FromZ
                    If oTZ >= 0 Then nf.Value(oTZ) = rl.ToZ
                    ' Left returns at most 20 characters, and the whole text when it is shorter.
                    If oDesc >= 0 Then nf.Value(oDesc) = Left(rl.Desc, 20)
                    nf.Store()
                    ' If an error occurs later, the returned list still holds the IDs stored so
                    ' far.
                    oids.Add(nf.OID)
                Next
                If iDebugLevel > 0 Then message.AddMessage(oids.Count & " 3D line(s) written to " & pLine3D.Name & ".")
            Catch ex As Exception
                sError = "Make3DLine: " & ex.Message
            End Try
            Return oids
        End Function

        Private Shared Function CombineLevels(ByVal levels As List(Of Double), ByVal iType As Integer) As Double
            Select Case iType
                Case WaterLevelOpType.WLVL_MAX : Return levels.Max()
                Case WaterLevelOpType.WLVL_MIN : Return levels.Min()
                Case WaterLevelOpType.WLVL_AVERAGE : Return levels.Average()
                ' Callers pass at least one level; WLVL_NONE and unknown types take the first.
                Case Else : Return levels(0)
            End Select
        End Function

        Private Shared Function RasterValue(ByVal r2 As IRaster2, ByVal p As IPoint) As Double
            Dim col, row As Integer
            r2.MapToPixel(p.X, p.Y, col, row)
            Dim props As IRasterProps = CType(r2, IRasterProps)
            ' MapToPixel can give a cell outside the raster; such positions, like a Nothing pixel
            ' value below, give NaN, which Make3DLine treats as no level.
            If col < 0 OrElse row < 0 OrElse col >= props.Width OrElse row >= props.Height Then Return Double.NaN
            Dim v As Object = r2.GetPixelValue(0, col, row)
            Return If(v Is Nothing, Double.NaN, CDbl(v))
        End Function

        ''' <summary>
        ''' Burns the Z of the 3D lines into a new raster sOutName in sOutFolder with the cells of the
        ''' template raster: each cell a line crosses takes the line's level there (cells crossed
        ''' more than once keep the lowest). Problems go to sErr.
        ''' </summary>
        Public Shared Function Convert3DLine2Raster(ByVal pLines As IFeatureLayer, ByVal pTemplate As IRasterLayer, ByVal sOutFolder As String, ByVal sOutName As String, ByVal bInteger As Boolean,
                                                    ByVal iTileX As Integer, ByVal iTileY As Integer, ByRef sErr As String) As IRaster
            Try
                If pLines Is Nothing OrElse pTemplate Is Nothing Then sErr = "Convert3DLine2Raster: a 3D line layer and a raster are needed." : Return Nothing
                Dim props As IRasterProps = CType(pTemplate.Raster, IRasterProps)
                Dim r2 As IRaster2 = CType(pTemplate.Raster, IRaster2)
                ' The X cell size is used for both cell width and height of the output.
                Dim cell As Double = props.MeanCellSize().X
                Dim nCols As Integer = props.Width, nRows As Integer = props.Height
                ' The array is indexed column first; NaN marks cells no line has reached.
                Dim cells(nCols - 1, nRows - 1) As Single
                For c As Integer = 0 To nCols - 1
                    For r As Integer = 0 To nRows - 1
                        cells(c, r) = Single.NaN
                    Next
                Next
                Dim cur As IFeatureCursor = pLines.FeatureClass.Search(Nothing, False)
                Dim f As IFeature = cur.NextFeature()
                Do While f IsNot Nothing
                    Dim pc As IPointCollection = CType(f.Shape, IPointCollection)
                    For i As Integer = 1 To pc.PointCount - 1
                        Dim a As IPoint = pc.Point(i - 1), b As IPoint = pc.Point(i)
                        ' Samples are at most half a cell apart: the segment length over half a
                        ' cell, rounded up, at least 1. Example: a 25-long segment with cell 10
                        ' gives n 5 and six samples at t 0, 0.2 up to 1, both ends included.
                        Dim n As Integer = Math.Max(1, CInt(Math.Ceiling(Math.Sqrt((b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2) / (cell / 2))))
                        For k As Integer = 0 To n
                            Dim t As Double = k / n
                            Dim col, row As Integer
                            r2.MapToPixel(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), col, row)
                            If col < 0 OrElse row < 0 OrElse col >= nCols OrElse row >= nRows Then Continue For
                            ' Z is interpolated linearly between the segment's vertices; samples
                            ' with a NaN Z leave the cell unchanged.
                            Dim z As Single = CSng(a.Z + t * (b.Z - a.Z))
                            If Single.IsNaN(z) Then Continue For
                            ' A cell reached by several samples or lines keeps the lowest level.
                            If Single.IsNaN(cells(col, row)) OrElse z < cells(col, row) Then cells(col, row) = z
                        Next
                    Next
                    f = cur.NextFeature()
                Loop
                ' Cells never reached are set to -9999, which is then declared the raster's NoData
                ' value.
                Const NODATA As Single = -9999
                For c As Integer = 0 To nCols - 1
                    For r As Integer = 0 To nRows - 1
                        If Single.IsNaN(cells(c, r)) Then cells(c, r) = NODATA
                    Next
                Next
                Directory.CreateDirectory(sOutFolder)
                Dim rws As IRasterWorkspace2 = CType(New RasterWorkspaceFactory().OpenFromFile(sOutFolder, 0), IRasterWorkspace2)
                Dim origin As IPoint = New ESRI.ArcGIS.Geometry.Point
                origin.X = props.Extent.XMin : origin.Y = props.Extent.YMin
                ' The new GRID takes the template's column and row counts, the cell size, one
                ' float band and its spatial reference, with the origin at the template extent's
                ' lower-left corner.
                Dim ds As IRasterDataset = rws.CreateRasterDataset(sOutName, "GRID", origin, nCols, nRows, cell, cell, 1, rstPixelType.PT_FLOAT, props.SpatialReference, True)
                Dim outRaster As IRaster = ds.CreateDefaultRaster()
                ' NoData is declared before the pixels are written.
                CType(outRaster, IRasterProps).NoDataValue = NODATA
                Dim size As IPnt = New Pnt
                size.X = nCols : size.Y = nRows
                Dim block As IPixelBlock3 = CType(outRaster.CreatePixelBlock(size), IPixelBlock3)
                ' The whole array goes into one block covering every cell, written once at pixel
                ' (0,0).
                block.PixelData(0) = cells
                Dim tlc As IPnt = New Pnt
                tlc.X = 0 : tlc.Y = 0
                CType(outRaster, IRasterEdit).Write(tlc, block)
                Return outRaster
            Catch ex As Exception
                sErr = "Convert3DLine2Raster: " & ex.Message
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
