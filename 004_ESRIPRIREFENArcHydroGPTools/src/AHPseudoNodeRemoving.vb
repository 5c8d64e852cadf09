' Runs a geoprocessing tool that reads a stream polyline feature class and writes a copy with its
' pseudo nodes removed, with the removal itself done by ApConfigGPSS.PseudoNodeRemoving.
' ParameterInfo builds the input and output parameters from ApLayer definitions and fills
' cApLayers, m_apProgMgr, m_configNodeName and m_ahProjName. Validate and Execute both depend on
' that shared state, so ParameterInfo must run on the instance first; Validate triggers it lazily,
' while Execute reads cApLayers directly. Execute maps each parameter value to its layer by the
' layer's Index, resolves the layers, runs the removal, then repacks the output and reports
' counts.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' Registered through AHGPFunctionFactory under the name RemoveStreamPseudoNodes; FullName looks up
''' that same name, so the two must stay in step.
''' </summary>
Public Class AHPseudoNodeRemoving
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Dim m_metaDataFile As String = "RemoveStreamPseudoNodes_archydro.xml"
    Dim m_helpContextID As Int64 = 60100101
    ''' <summary>
    ''' Created on demand by ParameterInfo or Execute, whichever runs first; Validate assumes it
    ''' already exists.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities2
    Dim m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Dim m_apProgMgr As ApProgworkMgr
    Dim m_ahdName As String
    Dim m_ahProjName As String
    ''' <summary>
    ''' Used only to read the AddOutputsToMap setting when deciding whether Execute puts the output
    ''' layer on the map.
    ''' </summary>
    Dim m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

    ''' <summary>
    ''' Empty until ParameterInfo runs; there it is either used as a lookup key or replaced by the
    ''' node name LoadXml returns.
    ''' </summary>
    Dim m_configNodeName As String

    Const k_FunctionName As String = "PseudoNodeRemoving"

    Dim i As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "RemoveStreamPseudoNodes"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Remove Stream Pseudo Nodes"
        End Get
    End Property

    ''' <summary>
    ''' Any failure in the factory lookup is swallowed, so callers get Nothing rather than an
    ''' exception.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pName As ESRI.ArcGIS.esriSystem.IName = Nothing
            Try
                Dim pfactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
                pName = pfactory.GetFunctionName("RemoveStreamPseudoNodes")
            Catch

            End Try
            Return pName
        End Get
    End Property

    Public Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Keyed by TagName and filled with the Stream input layer and the StreamWithoutPseudoNode
    ''' output layer; Execute walks these values to match layers to parameter values.
    ''' </summary>
    Dim cApLayers As ApLayers
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim pParamColl As IArray
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

                ' First tries a program manager tied to the current map; if none exists it falls
                ' back to loading ArcHydroTools.xml from the application path, and in that branch
                ' m_ahProjName keeps its previous value.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                pParamColl = New ESRI.ArcGIS.esriSystem.Array
                Dim inFeaturelayerParam As IGPParameterEdit3 = New GPParameter
                Dim outFeaturelayerParam As IGPParameterEdit3 = New GPParameter
                cApLayers = New ApLayers
                Dim localPath As String = m_apProgMgr.GetVectorLocation(m_configNodeName, "")
                ' The lookup passes a point geometry type, but the shape type is forced to
                ' polyline further down whatever this returns; a default vector layer is built
                ' when no configured layer is found.
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", localPath, True, ApLayer.ApLayerType.ApVectorAll, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                If apLayer Is Nothing Then
                    apLayer = New ApLayer()
                    apLayer.TagName = "Stream"
                    apLayer.LayerType = ApLayer.ApLayerType.ApVector
                    apLayer.ForInput = True
                End If

                ' The next blocks make sure the five integer fields the removal reads are declared
                ' on the input layer, adding only the ones the configuration lacks, so a tag is
                ' never added twice.
                Dim apField As ApField
                apField = apLayer.Fields.GetApFieldByTagName("HYDROID")
                If apField Is Nothing Then
                    apField = New ApField()
                    apField.TagName = "HYDROID"
                    apField.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    apLayer.Fields.Add(apField, apField.TagName)
                End If
                apField = apLayer.Fields.GetApFieldByTagName("FROM_NODE")
                If apField Is Nothing Then
                    apField = New ApField()
                    apField.TagName = "FROM_NODE"
                    apField.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    apLayer.Fields.Add(apField, apField.TagName)
                End If
                apField = apLayer.Fields.GetApFieldByTagName("TO_NODE")
                If apField Is Nothing Then
                    apField = New ApField()
                    apField.TagName = "TO_NODE"
                    apField.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    apLayer.Fields.Add(apField, apField.TagName)
                End If
                apField = apLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
                If apField Is Nothing Then
                    apField = New ApField()
                    apField.TagName = "NEXTDOWNID"
                    apField.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    apLayer.Fields.Add(apField, apField.TagName)
                End If
                apField = apLayer.Fields.GetApFieldByTagName("FEATUREID")
                If apField Is Nothing Then
                    apField = New ApField()
                    apField.TagName = "FEATUREID"
                    apField.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    apField.MustExist = 3
                    apLayer.Fields.Add(apField, apField.TagName)
                End If

                ' Overrides the MustExist flags even for fields that came from the configuration:
                ' HYDROID and NEXTDOWNID get 1 and FEATUREID gets 3, while FROM_NODE and TO_NODE
                ' keep whatever flag they had.
                For Each apField In apLayer.Fields.Values
                    ss = apField.TagName.ToUpper
                    If ss = "HYDROID" OrElse ss = "NEXTDOWNID" Then
                        apField.MustExist = 1
                    End If
                    If ss = "FEATUREID" Then
                        apField.MustExist = 3
                    End If
                Next

                apLayer.ForInput = True
                apLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                ' Index must equal the parameter's position in pParamColl, because Execute uses it
                ' to pick this layer's value out of paramvalues.
                apLayer.Index = 0
                cApLayers.Add(apLayer, apLayer.TagName)


                ' The input parameter gets no default path, while the output parameter below is
                ' seeded with the configured vector location.
                inFeaturelayerParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_stream_fc", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParamColl.Add(inFeaturelayerParam)


                localPath = m_apProgMgr.GetVectorLocation(m_configNodeName, "")
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamWithoutPseudoNode", localPath, True, ApLayer.ApLayerType.ApVectorAll, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                If apLayer Is Nothing Then
                    apLayer = New ApLayer()
                    apLayer.TagName = "StreamWithoutPseudoNode"
                    apLayer.LayerType = ApLayer.ApLayerType.ApVector
                    apLayer.ForInput = False
                End If
                apLayer.ForInput = False
                apLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                ' Second parameter position, matching the order in which the output parameter is
                ' added below.
                apLayer.Index = 1
                ' Marks the output layer as creatable, so the tool may produce a new feature class
                ' at that location.
                apLayer.CanCreate = ApLayer.ApLayerCreation.All
                Dim layerName As String = apLayer.Name

                cApLayers.Add(apLayer, apLayer.TagName)
                outFeaturelayerParam = ApConfigGP.GetGPParameterFromApLayer(localPath, apLayer, "out_stream_fc", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParamColl.Add(outFeaturelayerParam)

                Return pParamColl
            Catch ex As Exception
                ApConfig.Write2Log("AHPseudoNodeRemoving.ParameterInfo -226," + ex.ToString, False, -1, True, "", Nothing)
                Return Nothing
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Caches the parameter definitions once, which also fills cApLayers for Execute.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            ' UpdateParameters does nothing, so this branch changes no values.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If
            ' Checks the supplied values against the cached definitions; the resulting messages go
            ' back to the framework after UpdateMessages.
            Dim errors As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, errors)
            Return errors
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' A failure during validation becomes a single error message rather than an exception
            ' thrown to the framework.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Class-level scratch string shared by the field loop in ParameterInfo and the debug-level
    ''' read in Execute.
    ''' </summary>
    Dim ss As String
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Dim bCancelled As Boolean
        Dim dtStart As Long = System.DateTime.Now.Ticks
        If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
        Dim ahSpatialRef As ISpatialReference = Nothing
        Dim totalCount As Integer

        Try

            Dim strMsg As String


            Dim gpParam As IGPParameter
            Dim pApLay As ApLayer
            Dim gpValue As IGPValue
            Dim hshValues As Hashtable
            hshValues = New Hashtable
            ' Collects each layer's value in a table keyed by TagName, the form
            ' GetApLayersByGPValueCollection expects.
            For Each apLayer As ApLayer In cApLayers.Values
                gpParam = paramvalues.Element(apLayer.Index)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                hshValues.Add(apLayer.TagName, gpValue)
                ' Bit 2 of the debug level echoes each parameter as "index. name, value".
                If (ApConfig.AppDebugLevel And 2) = 2 Then
                    message.AddMessage(apLayer.Index & ". " & apLayer.Name & ", " & gpValue.GetAsText)
                End If

                ' Only input layers supply the spatial reference, so with one input it is always
                ' taken from the stream feature class.
                If apLayer.ForInput Then
                    Dim pFeatCls As IFeatureClass
                    m_gpUtilities.DecodeFeatureLayer(gpValue, pFeatCls, Nothing)
                    ahSpatialRef = CType(pFeatCls, IGeoDataset).SpatialReference
                End If
                'update the shapeType
                If apLayer.TagName = "XLine3DSimplified" Then
                    apLayer.ShapeType = esriGeometryType.esriGeometryPolyline
                End If
            Next
            Dim bclsProgDef As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, cApLayers, hshValues, strMsg, ahSpatialRef, "", False)
            ' A non-empty message means the layers could not be resolved, so the tool reports it
            ' and stops before any processing.
            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Exit Sub
            End If
            Dim countOfPseudoNode As Integer = 0

            ' A ProgDebug value that parses as an integer, such as "3", replaces the global debug
            ' level; an empty or non-numeric value keeps the current global level.
            ss = ApConfigWork.pApProgMgr.GetProgramParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "ProgDebug", "")
            Dim iDebugLevel As Integer
            If Not Integer.TryParse(ss, iDebugLevel) Then
                iDebugLevel = ApConfig.AppDebugLevel
            Else
                ApConfig.AppDebugLevel = iDebugLevel
            End If

            ' Any positive level opens a temporary log if none is open, and its path is reported
            ' at the end.
            If iDebugLevel > 0 Then
                If ApConfig.pApLogger Is Nothing Then
                    Call ApConfig.Try2OpenLogFileTemp("", "AP")
                End If
            End If
            Dim hydroidField As String = "HYDROID"
            Dim nextDownField As String = "NEXTDOWNID"
            Dim pFsMgr As ApFlowSplitMgr = Nothing
            Dim pTableFS As ITable = Nothing
            pApLay = bclsProgDef.GetApLayerByTagName("Stream")
            If pApLay IsNot Nothing Then
                Dim nextDownFC As IFeatureClass = CType(pApLay.pLayer, IFeatureLayer).FeatureClass
                Dim nextDownFCWS As IWorkspace = CType(nextDownFC, IDataset).Workspace
                ' The flow-split table is looked for beside the stream feature class as its alias
                ' plus "_FS"; for alias Streams that is "<workspace path>\Streams_FS".
                Dim tabName As String = nextDownFC.AliasName & "_FS"
                pTableFS = ApConfigGP.TryToOpenTableFromString(nextDownFCWS.PathName & "\" & tabName, m_gpUtilities)
                ' When the table cannot be opened, the removal receives Nothing for the flow-split
                ' manager.
                If pTableFS IsNot Nothing Then
                    pFsMgr = New ApFlowSplitMgr(pTableFS)
                Else
                    pFsMgr = Nothing
                End If
            End If

            ' Returns the number of lines processed; totalCount and countOfPseudoNode are read
            ' afterwards for the summary message.
            Dim totalProcessed As Integer = ApConfigGPSS.PseudoNodeRemoving(bclsProgDef, pFsMgr, trackcancel, message, totalCount, countOfPseudoNode, strMsg, iDebugLevel, hydroidField, nextDownField)
            Dim longStr As String
            If bCancelled = False Then
                If longStr <> "" Then
                    message.AddMessage(longStr)
                End If
            End If

            pApLay = bclsProgDef.GetApLayerByTagName("StreamWithoutPseudoNode")
            If pApLay IsNot Nothing Then
                ' Repacks the output parameter as a feature layer value built from the resolved
                ' data path, so the framework sees the feature class that was actually written.
                Dim outputGPpara As IGPParameter = paramvalues.Element(pApLay.Index)
                Dim outputGPVal As IGPValue = m_gpUtilities.CreateParameterValue(pApLay.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outputGPVal, outputGPpara)
                'add to output
                If m_gpUtilities.CanAddToMap() Then
                    If m_geoProcessor.AddOutputsToMap Then
                        m_gpUtilities.AddToMap(outputGPVal, pApLay.Name, False, Nothing)
                    End If
                End If
            End If
            ' Builds a summary such as "120 lines of 150 processed with 30 pseudo nodes removed.";
            ' elapsed time comes from the start ticks divided by 10,000,000 ticks per second and
            ' formatted to two decimals with an "s" suffix.
            longStr = totalProcessed & " lines of " & totalCount & " processed" _
                & " with " & countOfPseudoNode & " pseudo nodes removed. " _
                & "dt=" & ApConfigBasic.GetDSMsg(dtStart, -1, 10000000, "0.00", "s")

            message.AddMessage(longStr)
            If Not ApConfig.pApLogger Is Nothing Then
                message.AddMessage("LogFile: " & ApConfig.pApLogger.LogFileName)
            End If
        Catch ex As Exception
            ' Reports the full exception text with code -422 instead of letting the exception
            ' leave the tool.
            message.AddError(-422, "AHPseudoNodeRemoving: " & ex.ToString)
        Finally
            ' Releases the spatial reference's COM object explicitly, then forces collection and
            ' pending finalizers so other runtime wrappers let go of their COM objects before the
            ' tool returns.
            If Not ahSpatialRef Is Nothing Then
                Marshal.ReleaseComObject(ahSpatialRef)
                ahSpatialRef = Nothing
            End If
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub


    ''' <summary>
    ''' Non-interface wrapper that forwards straight to Execute.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Execute(paramvalues, TrackCancel, envMgr, message)
    End Sub

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function


    ''' <summary>
    ''' Nothing converts to False for a Boolean, so this returns False, whereas the interface member
    ''' IsLicensed returns True.
    ''' </summary>
    Public Function IsLicensed1() As Boolean
        Return Nothing
    End Function
    ''' <summary>
    ''' Adds no messages of its own; returning early on errors and falling through otherwise both
    ''' leave the validation messages unchanged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
                Exit Sub
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Return
    End Sub

    ''' <summary>
    ''' Non-interface wrapper that forwards to Validate, including its lazy setup of the parameters.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
End Class
