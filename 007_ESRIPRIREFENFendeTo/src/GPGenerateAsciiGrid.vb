' Builds an ESRI ASCII grid file from a grid-cell intersect feature layer. The file is a
' geoprocessing tool, so the framework calls ParameterInfo, then Validate, then Execute.
' ParameterInfo reads the parameter tags from the configuration into m_paramHash, and Execute
' needs that table to turn the chosen tag into a value field, a polygon layer tag and a grid file
' name. Execute resolves the input layer through the ApFramework helpers and hands it to
' GenerateASCIIGridWk. That method collects the distinct CELL_X and CELL_Y indices, writes the
' grid header, and writes one area-weighted mean of the value field per cell, top row first.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports System.IO

Public Class GPGenerateAsciiGrid : Implements IGPFunction2
#Region "Class Member Variables"

    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    Private m_metaDataFile As String = "GenerateASCIIGrid_geohms"
    ''' <summary>
    ''' Exposed through HelpContext, which returns it as an Integer.
    ''' </summary>
    Private m_helpContextID As Int64 = 60030018&
    Private m_geohmsConfigFileName As String
    Private m_mapElementName As String
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of the tool parameters inside the parameter array, set in ParameterInfo and used
    ''' by Execute to pick values out of paramvalues; they must match the order in which
    ''' ParameterInfo adds the parameters.
    ''' </summary>
    Private m_gridcellintersectIndex As Integer
    Private m_parameterNameIndex As Integer
    Private m_outputCompleteIndex As Integer
    ''' <summary>
    ''' Value field, polygon layer tag and grid file name for the selected tag, set by Execute from
    ''' m_paramHash and read by GenerateASCIIGridWk.
    ''' </summary>
    Private m_paramField As String
    Private m_paramPolygon As String
    Private m_paramGrid As String
    ''' <summary>
    ''' Maps each parameter tag from the configuration to a three-item ArrayList of field name,
    ''' polygon layer name and ASCII grid name. It is filled once per instance and never cleared, so
    ''' a tag already present keeps its first entry even if the configuration later changes.
    ''' </summary>
    Private m_paramHash As New Hashtable

#End Region

    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "GenerateASCIIGrid"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Generate ASCII Grid"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName
        Get
            ' Asks the tool's own function factory for the name object registered under this
            ' tool's name.
            Dim gpFunctionFactory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return gpFunctionFactory.GetFunctionName("GenerateASCIIGrid")
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                'Populate the m_apProgMgr variables before proceeding
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework.ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pParameters As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pParameter2 As IGPParameterEdit3 = New GPParameter
                Dim pInParamName As IGPParameterEdit3 = New GPParameter
                Dim pApLayer As ApLayer

                Dim pKey As String
                Dim pKeys As ICollection
                Dim pApXmlNode As Xml.XmlNode
                Dim pApList As Collections.ArrayList
                Dim pParamTag As String = ""
                Dim pNode As Xml.XmlNode
                Dim i As Integer
                Dim pDomainStr() As String = {}
                Dim pDomain As IGPDomain

                ' Each child of the ASCIIGridParameters node is read by attribute position:
                ' attribute 0 is the tag and key, and attributes 1 to 3 fill the list in the order
                ' Execute reads it back.
                pNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "ASCIIGridParameters", "Parameters", "", "")

                For i = 0 To pNode.ChildNodes.Count - 1
                    pApXmlNode = pNode.ChildNodes.Item(i)
                    ' A repeated tag is skipped, so the first node with that tag wins.
                    If Not m_paramHash.ContainsKey(pApXmlNode.Attributes(0).InnerXml) Then
                        pApList = New Collections.ArrayList
                        pApList.Add(pApXmlNode.Attributes(1).InnerXml) 'FieldName
                        pApList.Add(pApXmlNode.Attributes(2).InnerXml) 'PolygonLayerName
                        pApList.Add(pApXmlNode.Attributes(3).InnerXml) 'AsciiGridName
                        m_paramHash.Add(pApXmlNode.Attributes(0).InnerXml, pApList)
                    End If
                Next

                pKeys = m_paramHash.Keys
                ' With no child nodes this sizes the array to zero, so pDomainStr(0) below throws;
                ' the catch logs it and the property returns Nothing.
                ReDim pDomainStr(pKeys.Count - 1)
                i = -1
                ' Copies the hashtable keys into a plain array for the string domain. Hashtable
                ' order is not defined, so the default value pDomainStr(0) is whichever key
                ' enumerates first.
                For Each pKey In pKeys
                    i = i + 1
                    pDomainStr.SetValue(pKey, i)
                Next

                pDomain = ReturnStringDomain(pDomainStr)

                pInParamName = GetGPParameterStringDomain(pDomain, pDomainStr(0), "in_parameter_tag", "Select parameter tag to create ASCII grid", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pInParamName)
                m_parameterNameIndex = 0

                ' pParamTag is still empty here, so the layer is looked up with no tag.
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "GridCellIntersect", pParamTag, True, ApLayer.ApLayerType.GridCellIntersect, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Geometry, ApLayer.ApHas.Geometry, Nothing)
                pInParamName = GetGPParameterFromApLayer("", pApLayer, "in_gridcellintersect_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pInParamName)
                m_gridcellintersectIndex = 1

                ' Derived output that Execute sets to "True" or "False" to report whether the grid
                ' was written.
                pParameter2 = GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                pParameters.Add(pParameter2)
                m_outputCompleteIndex = 2

                Return pParameters
            Catch ex As Exception
                ' On failure the property falls through and returns Nothing after logging.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            Finally
                ' Forces collection and finalization so COM objects created while building the
                ' parameters are released before the tool dialog continues.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try
            ' The parameter definitions are built once and cached, because every later validation
            ' checks the values against them.
            If (m_parameters Is Nothing) Then m_parameters = ParameterInfo
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            ' The framework validation compares the user's values with the cached definitions, and
            ' UpdateMessages then sees its result.
            Dim errors As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, errors)
            Return errors
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            ' An exception is returned as a fresh message list with a single error of code 2, so
            ' the dialog shows it instead of failing.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' The messages object is cast to a single message only to check its error state;
            ' nothing else is added here.
            Dim gpMessage As IGPMessage = Messages
            If gpMessage.IsError Then Exit Sub
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Try
            'Populate the m_apProgMgr variables before proceeding
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework.ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pApLayer As ApFramework.ApLayer
            Dim pApLayers As ApLayers
            Dim pNewApLayers As ApLayers
            Dim pApFields As ApFields
            Dim pApField As ApField
            Dim gpParam As IGPParameter
            Dim pDebugl As Integer
            Dim txt As String
            Dim paramByKey As Hashtable
            Dim gpValue As IGPValue
            Dim pParameterInfo As IGPParameter
            Dim pGpValue As IGPValue
            Dim txGetAsTexte As String
            Dim pApArrayList As Collections.ArrayList


            pDebugl = ApConfigBasic.ProgDebugLevel

            paramByKey = New Collections.Hashtable
            pApLayers = New ApFramework.ApLayers

            pParameterInfo = CType(paramvalues.Element(m_parameterNameIndex), IGPParameter)
            pGpValue = m_gpUtilities.UnpackGPValue(pParameterInfo)
            txGetAsTexte = pGpValue.GetAsText()
            ' Looks up the chosen tag in the table that ParameterInfo filled. A tag that is not
            ' there yields Nothing, so the Item calls below throw and the outer catch reports the
            ' error.
            pApArrayList = CType(m_paramHash.Item(txGetAsTexte), Collections.ArrayList)
            m_paramField = pApArrayList.Item(0)
            m_paramPolygon = pApArrayList.Item(1)
            m_paramGrid = pApArrayList.Item(2)


            'Parameter1: GridCellIntersect layer
            gpParam = CType(paramvalues.Element(m_gridcellintersectIndex), IGPParameter)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' Describes the layer the worker expects: it is keyed by the polygon layer tag and
            ' lists CELL_Area, CELL_X, CELL_Y and the selected value field as fields that must
            ' exist.
            pApLayer = pApLayers.Create(m_paramPolygon, True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("CELL_Area", ApField.ApFieldMustExist.True)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("CELL_X", ApField.ApFieldMustExist.True)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("CELL_Y", ApField.ApFieldMustExist.True)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create(m_paramField, ApField.ApFieldMustExist.True)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            ' Ties that layer tag to the user's input value, so the helper below resolves the
            ' descriptor to the actual layer the user picked.
            paramByKey.Add(pApLayer.TagName, gpValue)

            txt = ""
            ' The helper reports problems through txt. A non-empty txt stops the tool before any
            ' file is touched.
            pNewApLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_mapElementName, pApLayers, paramByKey, txt, Nothing, "")

            If txt <> "" Then
                message.AddError(2, txt)
                Exit Sub
            End If

            ' The worker's return string is ignored; only exMessage, passed back in txt, decides
            ' success. It stays empty on success.
            GenerateASCIIGridWk(pNewApLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, txt)

            gpParam = CType(paramvalues.Element(m_outputCompleteIndex), IGPParameter)

            If txt <> "" Then
                ' The derived output is set before the error is added, so a failed run still
                ' reports "False".
                gpParam.Value.SetAsText("False")
                message.AddError(2, txt)
                Exit Sub
            Else
                gpParam.Value.SetAsText("True")
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            message.AddError(2, ex.ToString)
        End Try
    End Sub

#Region "Do Not Implement"
    ''' <summary>
    ''' Members in this region duplicate the interface members under suffixed names, and each one
    ''' simply forwards to its counterpart.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function
    ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return ParameterInfo
        End Get
    End Property
    ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return DialogCLSID
        End Get
    End Property
    ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub
    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return FullName
        End Get
    End Property
    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return HelpContext
        End Get
    End Property
    Public ReadOnly Property HelpFile1() As String
        Get
            Return HelpFile
        End Get
    End Property
    Public Function IsLicensed1() As Boolean
        Return IsLicensed()
    End Function
    Public ReadOnly Property MetadataFile1() As String
        Get
            Return MetadataFile
        End Get
    End Property
    Public ReadOnly Property Name1() As String
        Get
            Return Name
        End Get
    End Property
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region

#Region "Functions"

    ''' <summary>
    ''' Writes the grid file for the layer tagged m_paramPolygon and returns either a success text
    ''' or the error text that it also stores in exMessage. It makes one full scan of the layer to
    ''' find the grid extent, then runs one attribute query per cell.
    ''' </summary>
    Public Function GenerateASCIIGridWk(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim pFeature As IFeature
        Dim pFeatureCursor As IFeatureCursor
        Dim pPolygonArea As IArea
        Dim pTotalArea As Double
        Dim pWeightedAreaSum As Double
        Dim pFieldValue As String
        Dim pAvgValue As Object
        Dim gridFilePath As String
        Dim gridFilePathName As String
        Dim fileGrid As FileInfo
        Dim fileStreamGrid As FileStream
        Dim textFile As StreamWriter
        Dim pi As Long
        Dim pj As Long
        Dim pvalue As Double
        Dim pApLayer As ApLayer
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer
        Dim pCellArea As Object
        Dim pCellX As Object
        Dim pCellY As Object
        Dim pInCellx As Hashtable
        Dim pInCelly As Hashtable
        Dim pQFilter As IQueryFilter
        Dim pCount As Long
        Dim pOutMessage As String

        Try

            pApLayer = apLayers.GetApLayerByTagName(m_paramPolygon)
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            ' Resolves each ApField's position in the real feature class; the index lookups below
            ' depend on this running first.
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            Dim pIndexCellx As Long = pApLayer.Fields.GetApFieldByTagName("CELL_X").index
            Dim pIndexCelly As Long = pApLayer.Fields.GetApFieldByTagName("CELL_Y").index
            Dim pIndexArea As Double = pApLayer.Fields.GetApFieldByTagName("CELL_Area").index
            Dim pIndexAVG As Double = pApLayer.Fields.GetApFieldByTagName(m_paramField).index

            ' Only the value field is checked here. A negative index means the configured field
            ' name is absent from the layer.
            If pIndexAVG < 0 Then
                exMessage = m_paramField & " field not found in " & pApLayer.Name & "!"
                Return exMessage
            End If

            gridFilePath = m_apProgMgr.GetRasterLocation(m_configNodeName, m_mapElementName)
            ' Adds a trailing backslash if needed, so the map element folder and grid name can be
            ' appended directly.
            gridFilePath = IIf(Right(gridFilePath, 1) = "\", gridFilePath, gridFilePath & "\")

            gridFilePathName = gridFilePath & m_mapElementName & "\" & m_paramGrid

            fileGrid = New FileInfo(gridFilePathName)
            ' The stream below is opened with OpenOrCreate, which does not truncate. Deleting any
            ' old file first keeps leftover bytes from a longer previous grid out of the new one.
            If fileGrid.Exists Then
                fileGrid.Delete()

            End If

            Try
                fileStreamGrid = New FileStream(gridFilePathName, FileMode.OpenOrCreate, FileAccess.Write)
                textFile = New StreamWriter(fileStreamGrid)
            Catch ex As Exception
                exMessage = "Could not create the file  " & m_paramGrid & " in " & gridFilePath & m_mapElementName & "!"
                Return exMessage
            End Try

            Dim pCellList_X As New Collections.ArrayList
            Dim pCellList_Y As New Collections.ArrayList

            ' First pass over every feature, with no filter. It gathers each distinct CELL_X and
            ' CELL_Y value as a Long, using the hashtables for fast duplicate checks and the lists
            ' to keep the values for sorting.
            pFeatureCursor = pFeatureClass.Search(Nothing, False)

            pCount = pFeatureClass.FeatureCount(Nothing)
            messages.AddMessage("Sorting cells..")

            pFeature = pFeatureCursor.NextFeature
            pInCellx = New Hashtable
            pInCelly = New Hashtable
            pi = 0
            Do While Not pFeature Is Nothing
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If
                pi = pi + 1
                pCellX = pFeature.Value(pIndexCellx)
                pCellY = pFeature.Value(pIndexCelly)
                If IsNumeric(pCellX) Then
                    ' CLng rounds non-integer values, so 3.4 and 3.0 count as the same column
                    ' index. Non-numeric or null values are skipped.
                    If Not pInCellx.ContainsKey(CLng(pCellX)) Then
                        pCellList_X.Add(CLng(pCellX))
                        pInCellx.Add(CLng(pCellX), pCellX)
                    End If
                End If
                If IsNumeric(pCellY) Then
                    If Not pInCelly.ContainsKey(CLng(pCellY)) Then
                        pCellList_Y.Add(CLng(pCellY))
                        pInCelly.Add(CLng(pCellY), pCellY)
                    End If
                End If


                If pi = 1 Then pCellArea = pFeature.Value(pIndexArea)

                pFeature = pFeatureCursor.NextFeature
            Loop
            pCellList_X.Sort()
            pCellList_Y.Sort()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing

            ' The cell size comes from the GridCellProcess configuration. A missing or non-numeric
            ' value leaves it at 0, which is rejected below.
            pFieldValue = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GridCellProcess", "CellSize", "", "")
            Dim pCellSize As Double
            If IsNumeric(pFieldValue) Then pCellSize = CDbl(pFieldValue)

            If pCellSize = 0 Then
                exMessage = "Please specify the cell size of the Modclark grid in the XML and try again"
                Return exMessage
            End If
            If pCellList_X.Count = 0 Or pCellList_Y.Count = 0 Then

                exMessage = "X and Y coordinate list could not be populated. Check CELL_X and CELL_Y values in Gridcell Intersect layer and try again!"
                Return exMessage
            End If

            ' The lower-left corner is the smallest index times the cell size. For example, X
            ' indices 5, 6 and 7 with a cell size of 100 give xllcorner 500 and ncols 3.
            Dim pXMin As Double = pCellList_X.Item(0) * pCellSize
            Dim pYMin As Double = pCellList_Y.Item(0) * pCellSize


            ' ncols and nrows count distinct index values, not max minus min plus one. An index
            ' with no features produces no column or row at all.
            textFile.WriteLine("ncols         " & CStr(pCellList_X.Count))
            textFile.WriteLine("nrows         " & CStr(pCellList_Y.Count))
            textFile.WriteLine("xllcorner     " & pXMin.ToString(System.Globalization.CultureInfo.InvariantCulture))
            textFile.WriteLine("yllcorner     " & pYMin.ToString(System.Globalization.CultureInfo.InvariantCulture))
            textFile.WriteLine("cellsize      " & pCellSize.ToString(System.Globalization.CultureInfo.InvariantCulture))
            textFile.WriteLine("NODATA_value  -9999")


            Dim progressor As IStepProgressor
            If Not trackcancel Is Nothing Then
                ' The cancel tracker is also used as a step progressor. It advances once per
                ' written row, so its range is the row count.
                progressor = trackcancel
                progressor.MinRange = 0
                progressor.MaxRange = pCellList_Y.Count
                progressor.StepValue = 1
                progressor.Message = "Creating ASCII grid.."
                progressor.Position = 0
                progressor.Show()

            End If

            messages.AddMessage("Creating ASCII grid..")

            ' ASCII grids list the top row first, so rows run from the largest Y index down to the
            ' smallest while columns run left to right.
            For pj = pCellList_Y.Count - 1 To 0 Step -1
                pOutMessage = ""
                For pi = 0 To pCellList_X.Count - 1
                    If Not trackcancel Is Nothing Then
                        If Not trackcancel.Continue Then
                            exMessage = "Operation cancelled by the user!"
                            Return exMessage
                        End If
                    End If
                    pCellX = pCellList_X.Item(pi)
                    pCellY = pCellList_Y.Item(pj)
                    pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    ' Builds an equality filter from the field names and the index values, so each
                    ' cell costs one query. A 50 by 40 grid runs 2000 searches.
                    pQFilter.WhereClause = pApLayer.Fields.GetApFieldByTagName("CELL_X").Name & " = " & pCellX & " AND " & pApLayer.Fields.GetApFieldByTagName("CELL_Y").Name & " = " & pCellY
                    pFeatureCursor = pFeatureClass.Search(pQFilter, False)
                    pFeature = pFeatureCursor.NextFeature
                    pTotalArea = 0.0
                    pWeightedAreaSum = 0.0
                    Do While Not pFeature Is Nothing
                        pAvgValue = pFeature.Value(pIndexAVG)


                        ' Non-numeric or null values are left out of both sums. The value for the
                        ' cell is sum(value × area) / sum(area); for example, values 10 and 20 on
                        ' pieces of area 30 and 10 give (300 + 200) / 40 = 12.5.
                        If IsNumeric(pAvgValue) Then
                            pPolygonArea = CType(pFeature.ShapeCopy, ESRI.ArcGIS.Geometry.IArea)
                            pTotalArea += pPolygonArea.Area
                            pWeightedAreaSum += (pAvgValue * pPolygonArea.Area)
                        End If
                        pFeature = pFeatureCursor.NextFeature
                    Loop
                    ' A cell with no feature carrying a numeric value gets the NODATA value
                    ' written in the header.
                    If pTotalArea = 0 Then
                        pvalue = -9999
                    Else
                        pvalue = pWeightedAreaSum / pTotalArea
                    End If
                    ' Each value is preceded by a space and formatted with the invariant culture,
                    ' so the decimal separator is a point whatever the machine locale.
                    pOutMessage = pOutMessage & " " & pvalue.ToString(System.Globalization.CultureInfo.InvariantCulture)

                    ' Releases the cursor for each cell right away, so thousands of per-cell
                    ' searches do not pile up open COM cursors.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                Next
                textFile.WriteLine(pOutMessage)
                If Not progressor Is Nothing Then progressor.Step()

            Next
            If Not progressor Is Nothing Then
                progressor.Hide()
            End If

            ' The cursor is usually already released inside the loop; this also covers a grid
            ' whose loops ran no queries.
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            Return "Generating ASCII grid completed successfully!"

        Catch ex As Exception
            ' Any unexpected error is returned and stored as the full exception text, which
            ' Execute then adds as an error message.
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Runs on every exit, including a cancel or an error partway through, so rows already
            ' written are flushed and the file handle is released. The writer is closed before its
            ' underlying stream.
            If Not textFile Is Nothing Then
                textFile.Flush()
                textFile.Close()
                textFile = Nothing
            End If
            If Not fileStreamGrid Is Nothing Then
                fileStreamGrid.Close()
                fileStreamGrid = Nothing
            End If
            ' Frees a cursor left open when an exception or a cancel interrupted a per-cell query.
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try
    End Function

#End Region


End Class
