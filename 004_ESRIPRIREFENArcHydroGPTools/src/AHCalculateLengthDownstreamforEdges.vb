' A geoprocessing tool that takes one or more geometric-network edge feature classes and an
' optional length field name, checks them, and passes them as a layer set to
' ArcHydroOp.CalculateLengthDownstreamForEdges. ParameterInfo builds three parameters, records
' their positions in the index fields, creates the shared GP utilities and loads the Arc Hydro
' configuration, so it must run before UpdateParameters and Execute read values. Validate builds
' the parameter set once, lets UpdateParameters fill the length field choices from the numeric
' fields of the network's edge classes, and then runs the standard internal validation. Execute
' splits the multivalue text into single entries and turns each into a feature layer. It runs the
' operation only when every entry passes its checks, and it reports the result through a derived
' boolean output.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.geoprocessing

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun

Public Class AHCalculateLengthDownstreamforEdges
  Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

  Private m_geoProcessor As Geoprocessing.GeoProcessor = New Geoprocessing.GeoProcessor
  ''' <summary>
  ''' Created in ParameterInfo when still Nothing; Validate, UpdateParameters and Execute all call
  ''' through it without creating it.
  ''' </summary>
  Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
  ''' <summary>
  ''' Validate fills this from ParameterInfo when it is Nothing; UpdateParameters then replaces it
  ''' with the current values, and Validate passes it to InternalValidate.
  ''' </summary>
  Private m_parameters As IArray = Nothing

  Private m_metaDataFile As String = "CalculateLengthDownstreamforEdges_archydro.xml"
  Private m_helpContextID As Long = 60020005
  Private m_ahdName As String
  Private m_ahProjName As String
  ''' <summary>
  ''' Taken from the current map when one is found there, otherwise created and loaded from
  ''' ArcHydroTools.xml in the application path.
  ''' </summary>
  Private m_apProgMgr As ApProgworkMgr
  ''' <summary>
  ''' Passed to GetProgMgrInMap as the lookup key; it stays unset until LoadXml returns a node name
  ''' on the first load without a map manager.
  ''' </summary>
  Private m_configNodeName As String

  '//Indexes for the GP parameters
  Private m_EdgeIndex As Integer
  ''' <summary>
  ''' Set in ParameterInfo to match the order in which parameters are added (0 edges, 1 length
  ''' field, 2 output); UpdateParameters and Execute read paramvalues by these positions.
  ''' </summary>
  Private m_lengthfieldIndex As Integer
  Private m_outputIndex As Integer

#Region "IGPFunction2 Interface Members"

  Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
    Get
      Return "CalculateLengthDownstreamForEdges"
    End Get
  End Property

  Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
    Get
      Return "Calculate Length Downstream for Edges"
    End Get
  End Property

  Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
    Get
      Dim pFunctionFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
      ' Looks the function up in the tool factory under the same string that Name returns.
      Return pFunctionFactory.GetFunctionName("CalculateLengthDownstreamForEdges")
    End Get
  End Property

  Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
    Return Nothing
  End Function

  Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
    Get
      Return m_helpContextID
    End Get
  End Property

  Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
    Get
      Return ("arc_hydro_toolbox.chm")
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

  Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements _
               ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
    Get
      'Dialogs are now disabled for GP functions.
      Return Nothing
    End Get
  End Property

  Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
    Get
      ' Any exception is logged and the property then returns Nothing, because the Catch block
      ' returns no value.
      Try
        If (m_gpUtilities Is Nothing) Then
          m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
        End If

        ' When a map manager exists, its map element name is kept as the project name; otherwise
        ' the XML is loaded and its node name stored for later lookups.
        m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

        If (m_apProgMgr Is Nothing) Then
          m_apProgMgr = New ApProgworkMgr
          m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
          m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
        Else
          m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
        End If


        'input edge feature class, multivalue
        Dim paramvarArr As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

        Dim pInEdgesParam As Geoprocessing.IGPParameterEdit3 = New Geoprocessing.GPParameter
        Dim pInEdgesParamOutput As Geoprocessing.IGPParameterEdit3 = New Geoprocessing.GPParameter

        ' The multivalue type and its empty default value both use feature layers as member type,
        ' so the initial value matches the declared data type.
        Dim pEdgesType As Geodatabase.IGPDataType = New Geoprocessing.GPFeatureLayerType

        Dim pMultiEdges As Geodatabase.IGPMultiValueType = New Geodatabase.GPMultiValueType
        pMultiEdges.MemberDataType = pEdgesType
        Dim pEdgesValue As Geodatabase.IGPMultiValue = New Geodatabase.GPMultiValue
        pEdgesValue.MemberDataType = pEdgesType

        ' domain of the input feature
        Dim pFeatClassDomainingress As Geodatabase.IGPFeatureClassDomain = New Geodatabase.GPFeatureClassDomain
        ' Limits input to polyline classes whose feature type is simple or complex edge, the same
        ' two types UpdateParameters and Execute accept.
        pFeatClassDomainingress.AddType(esriGeometryType.esriGeometryPolyline)
        pFeatClassDomainingress.AddFeatureType(ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTComplexEdge)
        pFeatClassDomainingress.AddFeatureType(ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimpleEdge)

        pInEdgesParam.Name = "input_edge_features"
        pInEdgesParam.DisplayName = "Input Edge Feature Classes"
        pInEdgesParam.ParameterType = Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
        pInEdgesParam.Direction = Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
        pInEdgesParam.DataType = pMultiEdges

        pInEdgesParam.Value = pEdgesValue
        pInEdgesParam.Domain = pFeatClassDomainingress

        m_EdgeIndex = 0
        paramvarArr.Add(pInEdgesParam)

        ' input field
        pInEdgesParam = ApConfigGP.GetGPParameterStringDomain(New Geoprocessing.GPCodedValueDomain, "", "length_field", "Length Field", Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
        paramvarArr.Add(pInEdgesParam)
        m_lengthfieldIndex = 1

        'output complete
        pInEdgesParamOutput = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, Geoprocessing.esriGPParameterType.esriGPParameterTypeDerived)
        paramvarArr.Add(pInEdgesParamOutput)
        m_outputIndex = 2

        Return paramvarArr

      Catch ex As Exception
        ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
      Finally
        ' Forces collection in every case so the COM objects created above are released promptly.
        GC.Collect()
        GC.WaitForPendingFinalizers()
      End Try

    End Get
  End Property

  Public Function Validate(ByVal paramvalues As IArray, _
                           ByVal updateValues As Boolean, _
                           ByVal envMgr As Geoprocessing.IGPEnvironmentManager) _
                           As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
    Try
      ' The parameter definitions are built only once per instance; this also creates
      ' m_gpUtilities, which the calls below need.
      If m_parameters Is Nothing Then
        m_parameters = Me.ParameterInfo
      End If

      ' Domains are refreshed before InternalValidate so the chosen length field is checked
      ' against the current field list.
      If (updateValues = True) Then
        UpdateParameters(paramvalues, envMgr)
      End If

      Dim returnMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
      UpdateMessages(paramvalues, envMgr, returnMessages)

      Return returnMessages

    Catch ex As Exception
      ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
      ' On failure a single error carrying the exception message is returned, so the caller gets
      ' messages instead of an exception.
      Dim errMsgs As IGPMessages = New GPMessagesClass
      errMsgs.AddError(2, ex.Message)
      Return errMsgs
    End Try

  End Function

  ''' <summary>
  ''' Rebuilds the length field domain from the geometric network of the selected edge layers and
  ''' picks a default when no field is chosen yet.
  ''' </summary>
  Public Sub UpdateParameters(ByVal paramvalues As IArray, _
                              ByVal pEnvMgr As Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

    Dim pGeoNetwork As IGeometricNetwork = Nothing
    Dim nameIdx As Integer = 0

    Try
      m_parameters = paramvalues
      ' hNames collects field names and hEnames collects the edge classes under keys "1", "2" and
      ' so on, taken from nameIdx.
      Dim hNames As New dCollection
      Dim hEnames As New dCollection
      Dim pStringDomain As IGPCodedValueDomain = New Geoprocessing.GPCodedValueDomain

      Dim pInEdgeParam As Geoprocessing.IGPParameter = paramvalues.Element(m_EdgeIndex)
      Dim pInEdgeVal As IGPValue = m_gpUtilities.UnpackGPValue(pInEdgeParam)

      Dim pInfieldsParam As Geoprocessing.IGPParameter3 = paramvalues.Element(m_lengthfieldIndex)
      Dim pInfieldsGPval As IGPValue = m_gpUtilities.UnpackGPValue(pInfieldsParam)
      Dim pInFieldsParamEdit As Geoprocessing.IGPParameterEdit3 = pInfieldsParam

      'connect to feature class
      If Not pInEdgeVal.IsEmpty Then

        If TypeOf pInEdgeVal Is Geodatabase.IGPMultiValue Then
          Dim pInVals As Geodatabase.IGPMultiValue = pInEdgeVal
          Dim idx As Integer

          ' pGeoNetwork is overwritten for each entry that resolves to a network, so the last such
          ' entry decides which network supplies the fields.
          For idx = 0 To pInVals.Count - 1
            Dim pIGpValue As IGPValue = pInVals.get_Value(idx)
            Dim pInFeatureClass As IFeatureClass = Nothing
            Dim pQueryFilter As IQueryFilter = Nothing
            m_gpUtilities.DecodeFeatureLayer(pIGpValue, pInFeatureClass, pQueryFilter)

            If Not pInFeatureClass Is Nothing Then
              If pInFeatureClass.FeatureType = esriFeatureType.esriFTSimpleEdge Or pInFeatureClass.FeatureType = esriFeatureType.esriFTComplexEdge Then

                ' The class's feature dataset is read through its network collection to count and
                ' reach its geometric networks.
                Dim pFeatureDataset As INetworkCollection = pInFeatureClass.FeatureDataset

                ' With one network in the dataset it is taken directly. With several, the first
                ' network that holds a class under the layer's class name is used. Errors from
                ' ClassByName count as not found.
                If pFeatureDataset.GeometricNetworkCount = 1 Then
                  pGeoNetwork = pFeatureDataset.GeometricNetwork(0)
                ElseIf pFeatureDataset.GeometricNetworkCount > 1 Then
                  Dim iNet As Integer

                  For iNet = 0 To pFeatureDataset.GeometricNetworkCount - 1
                    Dim pFeatClsContainer As IFeatureClassContainer

                    pFeatClsContainer = pFeatureDataset.GeometricNetwork(iNet)
                    Try
                      If pFeatClsContainer.ClassByName(CType(pInFeatureClass, IDataset).Name) Is Nothing Then
                        Continue For
                      Else
                        pGeoNetwork = pFeatureDataset.GeometricNetwork(iNet)
                        Exit For
                      End If
                    Catch ex As Exception
                    End Try
                  Next
                Else
                  Dim msg As String = "No network found for feature class " & pInFeatureClass.AliasName.ToString() & "."
                End If
              End If
            End If
          Next
        End If

        ' When no entry yields a network, the existing domain and value are left as they are.
        If Not pGeoNetwork Is Nothing Then
          Dim num As Integer = 0
          Dim pFClsContainer As IFeatureClassContainer = pGeoNetwork

          ' Every edge class in the network is scanned, not only the selected ones. With two edge
          ' classes, their numeric fields go into hNames and the classes go into hEnames under
          ' keys "1" and "2".
          For num = 0 To pFClsContainer.ClassCount - 1
            Dim pFcl As IFeatureClass = pFClsContainer.Class(num)
            If pFcl.FeatureType = esriFeatureType.esriFTComplexEdge Or pFcl.FeatureType = esriFeatureType.esriFTSimpleEdge Then
              ApConfigGP.ReturnNumericFields(pFcl, hNames)
              nameIdx = nameIdx + 1
              hEnames.Add(pFcl, CStr(nameIdx))
            End If
          Next
          ' After ReturnCommonFields works on both collections, each name left in hNames becomes a
          ' coded value whose code and name are the same string.
          ApConfigGP.ReturnCommonFields(hEnames, hNames)
          For Each sname As Object In hNames
            pStringDomain.AddStringCode(CStr(sname), CStr(sname))
          Next
          pInFieldsParamEdit.Domain = pStringDomain

          'Default choice
          If pInfieldsGPval.GetAsText = "" Then
            If pStringDomain.CodeCount > 0 Then
              pInFieldsParamEdit.Value = pStringDomain.Value(0)
            End If
          End If
        End If
      End If

    Catch ex As Exception
      ' Errors are only logged, so validation goes on with whatever domain was already assigned.
      ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
    End Try

  End Sub

  Public Sub UpdateMessages(ByVal paramvalues As IArray, _
                            ByVal pEnvMgr As Geoprocessing.IGPEnvironmentManager, _
                            ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
    Try

      ' Only checks for errors and adds no messages of its own; InternalValidate has already
      ' produced all messages.
      If Messages.IsError() Then
        Exit Sub
      End If

    Catch ex As Exception
      ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
    End Try
  End Sub

  Public Sub Execute(ByVal paramvalues As IArray, _
                     ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                     ByVal envMgr As Geoprocessing.IGPEnvironmentManager, _
                     ByVal message As Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
    Dim complete As String = Nothing
    Dim pEdgeFLayer As IFeatureLayer
    Dim pEdgeFC As IFeatureClass = Nothing
    Dim pStringArray() As String = Nothing

    Try
      ' The same configuration lookup as in ParameterInfo, repeated so Execute has a manager when
      ' it runs on a fresh call.
      m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

      If (m_apProgMgr Is Nothing) Then
        m_apProgMgr = New ApProgworkMgr
        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
      Else
        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
      End If

      Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel

      Dim pInEdgeParam As Geoprocessing.IGPParameter
      Dim pInEdgeVal As IGPValue

      Dim pInFieldParam As Geoprocessing.IGPParameter
      Dim pInFieldVal As IGPValue

      '//Getting index of layers
      pInEdgeParam = paramvalues.Element(m_EdgeIndex)
      pInEdgeVal = m_gpUtilities.UnpackGPValue(pInEdgeParam)

      pInFieldParam = paramvalues.Element(m_lengthfieldIndex)
      pInFieldVal = m_gpUtilities.UnpackGPValue(pInFieldParam)

      ' The multivalue text is a semicolon-separated list; "Edges1;Edges2" gives two entries, each
      ' handled on its own below.
      If TypeOf pInEdgeVal Is Geodatabase.IGPMultiValue Then
        Dim msg As String

        msg = pInEdgeVal.GetAsText()
        If msg <> "" Then
          pStringArray = msg.Split(CChar(";"))
          Dim ll As Integer = pStringArray.Length
        End If
      End If

      ' Used when no field was given or its text is blank; every entry is later required to
      ' contain whichever field name is chosen here.
      Dim pLengthField As String = "shape_length"
      If pInFieldVal.IsEmpty = False Then
        If pInFieldVal.GetAsText <> "" Then
          pLengthField = pInFieldVal.GetAsText()
        End If
      End If

      Dim pVariableNameDict As Hashtable = New Hashtable
      Dim pLayers As ApLayers = New ApLayers
      Dim ii As Integer
      Dim LayerName As String
      Dim apLayer As ApLayer
      Dim pFieldLengthdown As ApField

      Dim breakProcess As Boolean = False

      ' Builds one ApLayer per entry and adds it to pLayers only if the entry passes every check
      ' below.
      For ii = 0 To pStringArray.Length - 1
        '//Getting name of variables

        LayerName = "Edge"
        ' A single entry is named "Edge"; several entries are named "Edge0", "Edge1" and so on by
        ' their position.
        If pStringArray.Length > 1 Then
          LayerName = LayerName & CStr(ii)
        End If

        apLayer = pLayers.Create(LayerName, True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.CreateNew, _
        Nothing, esriGeometryType.esriGeometryLine)
        With apLayer.Fields
          ' Each layer description requires a double field LENGTHDOWN on the edge class.
          pFieldLengthdown = .Create("LENGTHDOWN", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeDouble)
          .Add(pFieldLengthdown, pFieldLengthdown.TagName)
        End With

        '//Getting layers from multi featurelayer
        pInEdgeVal = m_gpUtilities.CreateParameterValue(pStringArray(ii), New Geoprocessing.GPFeatureLayerType, Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)

        Try
          ' First tries to decode a layer; if that fails or gives nothing, the text is opened as a
          ' feature class path and wrapped in a new FeatureLayer.
          pEdgeFLayer = m_gpUtilities.DecodeLayer(pInEdgeVal)
          If Not pEdgeFLayer Is Nothing Then
            pEdgeFC = pEdgeFLayer.FeatureClass
          End If
        Catch ex As Exception
          pEdgeFLayer = Nothing
        End Try

        If pEdgeFLayer Is Nothing Then
          pEdgeFC = m_gpUtilities.OpenFeatureClassFromString(pInEdgeVal.GetAsText)
          If Not pEdgeFC Is Nothing Then
            pEdgeFLayer = New FeatureLayer
            pEdgeFLayer.FeatureClass = pEdgeFC
          End If
        End If

        ' Checks run in order: layer found, class present, edge type, length field present. A
        ' failing entry adds an error and sets breakProcess, but the loop continues so every bad
        ' entry is reported in the same run.
        If pEdgeFLayer Is Nothing Then
          message.AddError(2, "Feature layer not found for edge feature class " & pStringArray(ii) & ".")
          breakProcess = True
        ElseIf pEdgeFC Is Nothing Then
          message.AddError(2, pStringArray(ii) & " is not a valid feature class.")
          breakProcess = True
        ElseIf pEdgeFC.FeatureType <> esriFeatureType.esriFTSimpleEdge And pEdgeFC.FeatureType <> esriFeatureType.esriFTComplexEdge Then
          message.AddError(2, pStringArray(ii) & " is not a simple or complex edge feature class.")
          breakProcess = True
        ElseIf pEdgeFC.Fields.FindField(pLengthField) < 0 Then
          message.AddError(2, pLengthField & " field not found in edge feature class " & pStringArray(ii) & ".")
          breakProcess = True
        Else
          ' A valid entry takes the resolved layer and the class alias as its name before it is
          ' added under its tag name.
          apLayer.pLayer = pEdgeFLayer
          apLayer.Name = pEdgeFC.AliasName
          pLayers.Add(apLayer, apLayer.TagName)
        End If
      Next

      ' The operation runs only when every entry passed; otherwise the errors above stand and the
      ' output keeps its value.
      If breakProcess = False Then
        'Run command here
        ArcHydroOp.CalculateLengthDownstreamForEdges(pLayers, pLengthField, ApConfigBasic.ProgDebugLevel, trackcancel, message, complete)

        'message setting here
        Dim outputParam As Geoprocessing.IGPParameter = paramvalues.Element(m_outputIndex)
        ' A non-empty complete string from the operation is treated as its error text: the output
        ' is set to False and that text is added as an error.
        If complete <> "" Then
          outputParam.Value.SetAsText("False")
          message.AddError(2, complete)
          Exit Sub
        End If
        outputParam.Value.SetAsText("True")
        ' The map view is refreshed only when a manager is found in the current map.
        If ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml") IsNot Nothing Then
          m_apProgMgr.pMxDoc.ActiveView.Refresh()
        End If
      End If

    Catch ex As Exception
      ' The exception is logged and its full text is added as an error, leaving the output
      ' parameter as it was.
      ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
      message.AddError(2, ex.ToString())
    End Try
  End Sub


#Region "Overloaded IGPFunction2 Interface Members"
  ''' <summary>
  ''' These "1" members are plain forwarders to the interface members above, giving the same results
  ''' when called directly.
  ''' </summary>
  Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
    Return Nothing
  End Function

  ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
    Get
      Return Me.ParameterInfo
    End Get
  End Property

  ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
    Get
      Return Me.DialogCLSID
    End Get
  End Property

  ReadOnly Property DisplayName1() As String
    Get
      Return Me.DisplayName
    End Get
  End Property

  Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
               ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
               ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
               ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
    ' Runs the same Execute path, including the need for ParameterInfo to have set m_gpUtilities
    ' and the indexes first.
    Execute(paramvalues, trackcancel, envMgr, message)
  End Sub

  ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
    Get
      Return Me.FullName
    End Get
  End Property

  ReadOnly Property HelpContext1() As Integer
    Get
      Return Me.HelpContext
    End Get
  End Property

  ReadOnly Property HelpFile1() As String
    Get
      Return Me.HelpFile
    End Get
  End Property

  Function IsLicensed1() As Boolean
    Return Me.IsLicensed()
  End Function

  ReadOnly Property MetadataFile1() As String
    Get
      Return Me.MetadataFile
    End Get
  End Property

  ReadOnly Property Name1() As String
    Get
      Return Me.Name
    End Get
  End Property

  Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                     ByVal updateValues As Boolean, _
                     ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                     As ESRI.ArcGIS.Geodatabase.IGPMessages
    ' Forwards to Validate, which builds the parameter set itself if it has not been built yet.
    Return Me.Validate(paramvalues, updateValues, envMgr)
  End Function

#End Region

#End Region

End Class
