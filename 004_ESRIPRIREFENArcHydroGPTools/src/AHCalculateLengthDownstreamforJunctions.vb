' Runs a geoprocessing tool that computes a downstream length for each junction of one or more
' simple or complex junction feature classes, storing it in a LENGTHDOWN double field through
' ArcHydroOp.CalculateLengthDownstreamForJunctions. ParameterInfo defines three parameters: the
' junction layers, an optional length field and a derived completion flag. It also records their
' positions and creates m_gpUtilities, so it has to run before Validate, UpdateParameters or
' Execute can use either. UpdateParameters fills the length field's choices from numeric fields of
' the edge classes in the junctions' geometric network. Execute splits the selected layers, checks
' each one and passes them to the computation only when all are valid, then sets the completion
' flag from the returned message.
Imports System
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun


Public Class AHCalculateLengthDownstreamforJunctions
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' Returned as-is by MetadataFile; m_helpContextID is returned by HelpContext.
    ''' </summary>
    Private m_metaDataFile As String = "CalculateLengthDownstreamforJunctions_archydro.xml"
    Private m_helpContextID As Long = 60020006

    ''' <summary>
    ''' Configuration state shared by ParameterInfo and Execute; m_configNodeName comes from LoadXml
    ''' and is passed back to GetProgMgrInMap on later calls.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String


    ''' <summary>
    ''' Positions of the three parameters in the parameter array, assigned in ParameterInfo in the
    ''' same order the parameters are added; the other methods read values by these positions.
    ''' </summary>
    Private m_junctionIndex As Integer
    Private m_lengthfieldIndex As Integer
    Private m_outputIndex As Integer

    Public ReadOnly Property Name() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "CalculateLengthDownstreamForJunctions"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Calculate Length Downstream for Junctions"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Resolves the tool's name object by looking up Name through the tool's function
            ' factory.
            Dim aoFacotryName As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            Return aoFacotryName.GetFunctionName(Name)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As System.Int32 Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As System.Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' This is the only place m_gpUtilities is assigned, so Validate, UpdateParameters
                ' and Execute depend on ParameterInfo having been read first.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

                ' When a manager for the current map exists, the project name is taken from the
                ' map; otherwise the configuration is loaded from ArcHydroTools.xml in the
                ' application folder, and the returned node name is kept for later lookups.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim pArray As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim pEditParam, poutParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3

                '' Input junction features 
                pEditParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                poutParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                'Set up the junction feature class (input)
                'parameter 0
                Dim pFeatureClassType As ESRI.ArcGIS.Geodatabase.IGPDataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass
                ' A multivalue type lets the user pick several junction layers; the parameter's
                ' starting value is an empty multivalue of the same member type.
                Dim pFeatureClassArrayType As ESRI.ArcGIS.Geodatabase.IGPMultiValueType = New ESRI.ArcGIS.Geodatabase.GPMultiValueTypeClass
                pFeatureClassArrayType.MemberDataType = pFeatureClassType
                Dim pFeatureClassArray As ESRI.ArcGIS.Geodatabase.IGPMultiValue = New ESRI.ArcGIS.Geodatabase.GPMultiValueClass
                pFeatureClassArray.MemberDataType = pFeatureClassType

                ' The domain limits choices to point feature classes whose feature type is simple
                ' or complex junction.
                Dim pFCDomain As ESRI.ArcGIS.Geodatabase.IGPFeatureClassDomain = New ESRI.ArcGIS.Geodatabase.GPFeatureClassDomainClass()
                pFCDomain.AddType(esriGeometryType.esriGeometryPoint)

                pFCDomain.AddFeatureType(esriFeatureType.esriFTSimpleJunction)
                pFCDomain.AddFeatureType(esriFeatureType.esriFTComplexJunction)

                pEditParam.Name = "input_junction_features"
                pEditParam.DisplayName = "Input Junction Feature Classes"
                pEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pEditParam.DataType = pFeatureClassArrayType
                pEditParam.Value = pFeatureClassArray
                pEditParam.Domain = pFCDomain
                ' Must match the order of pArray.Add calls, since every other method reads
                ' parameters by this position.
                m_junctionIndex = 0
                pArray.Add(pEditParam)


                ''Length Field
                'Parameter1
                pEditParam = ApConfigGP.GetGPParameterStringDomain(New ESRI.ArcGIS.Geoprocessing.GPCodedValueDomainClass, String.Empty, _
                                                         "length_field", "Length Field", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)

                ' Optional string parameter whose coded-value domain starts empty and is filled by
                ' UpdateParameters; if it stays blank, Execute falls back to "shape_length".
                pArray.Add(pEditParam)
                m_lengthfieldIndex = 1

                'out_complete parameter
                'completion parameter Parameter2
                poutParam = ApConfigGP.GetGPParameterBoolean(Nothing, _
                                                               False, "out_complete", "Output Complete", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)

                ' Derived boolean output that Execute sets to "True" or "False" according to the
                ' outcome of the computation.
                pArray.Add(poutParam)
                m_outputIndex = 2

                Return pArray
            Catch ex As Exception
                ' On failure the error is logged and the property returns Nothing, since no Return
                ' is reached.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on every exit path, including after the successful Return, forcing a
                ' collection and waiting for finalizers.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                             ByVal updateValues As Boolean, _
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' Parameter definitions are built once and cached for later validations.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo

            If (updateValues = True) Then
                ' The length field domain is rebuilt before internal validation only when the
                ' framework asks for value updates.
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim returnMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, _
                                                                        paramvalues, updateValues, True, envMgr)

            'call update messages to check for parameter errors
            UpdateMessages(paramvalues, envMgr, returnMessages)

            Return returnMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' On failure a new message set holding a single error with code 2 and the exception
            ' text is returned instead of nothing.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim pParamStr As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pfileParam As ESRI.ArcGIS.Geoprocessing.IGPParameter3
            Dim pFileParamEdit As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
            Dim pOutputGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim pInputMV As ESRI.ArcGIS.Geodatabase.IGPMultiValue
            Dim i As Integer

            ' From here m_parameters holds the current parameter values, not the definitions built
            ' by ParameterInfo.
            m_parameters = paramvalues
            ' Field-name collection filled by the ApConfigGP helpers from the network's edge
            ' classes; each entry becomes one coded value of the length field domain.
            Dim uidHTable As New ESRI.PRIREFEN.ApFramework.dCollection

            Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pNetwrk As IGeometricNetwork
            Dim i_counter As Integer

            Dim pFeatClass As IFeatureClass

            Dim layerCollection As New ApFramework.dCollection
            ' A fresh domain is built on every call and replaces the previous one wholesale.
            Dim inCodeDomain As IGPCodedValueDomain = New GPCodedValueDomainClass

            Dim value
            'get input junction feature classes from the parameters.
            pParamStr = paramvalues.Element(m_junctionIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParamStr)
            pfileParam = paramvalues.Element(m_lengthfieldIndex)
            pOutputGPValue = m_gpUtilities.UnpackGPValue(pfileParam)
            pFileParamEdit = pfileParam
            'If they're good then go ahead and update the domain from the valid input layers
            If Not pGPValue.IsEmpty Then
                If TypeOf (pGPValue) Is IGPMultiValue Then
                    'extract the input layer array
                    pInputMV = pGPValue

                    ' Each selected layer is decoded to its feature class; only junction feature
                    ' classes go on to the network lookup.
                    For i = 0 To pInputMV.Count - 1
                        pGPValue = pInputMV.get_Value(i)
                        m_gpUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)
                        If Not pFeatureClass Is Nothing Then

                            If pFeatureClass.FeatureType = esriFeatureType.esriFTSimpleJunction Or pFeatureClass.FeatureType = esriFeatureType.esriFTComplexJunction Then

                                Dim featdset As IFeatureDataset = pFeatureClass.FeatureDataset
                                ' The junction's feature dataset is cast to INetworkCollection so
                                ' its geometric networks can be counted and read.
                                Dim pdatasetContainer As INetworkCollection = featdset

                                ' With one network it is taken directly. With several, the first
                                ' whose class container resolves the junction's class name is
                                ' used.
                                If (pdatasetContainer.GeometricNetworkCount = 1) Then
                                    pNetwrk = pdatasetContainer.GeometricNetwork(0)
                                ElseIf pdatasetContainer.GeometricNetworkCount > 1 Then
                                    Dim l As Integer = 0
                                    For l = 0 To pdatasetContainer.GeometricNetworkCount - 1

                                        Dim Containe As IFeatureClassContainer
                                        Containe = CType(pdatasetContainer.GeometricNetwork(l), IFeatureClassContainer)

                                        ' ClassByName may throw for a network that does not hold
                                        ' the class; the exception is swallowed so the search
                                        ' moves on to the next network.
                                        Try
                                            If Not Containe.ClassByName(CType(pFeatureClass, IDataset).Name) Is Nothing Then
                                                pNetwrk = pdatasetContainer.GeometricNetwork(l)
                                                Exit For
                                            End If
                                        Catch ex As Exception

                                        End Try

                                    Next
                                Else
                                    Dim noNetworkMsg As String = "No network found for feature class " & pFeatureClass.AliasName & "."

                                End If


                            End If

                        End If
                    Next
                    ' pNetwrk is overwritten for each junction class that resolves a network, so
                    ' the edge classes listed come from the network found last in the loop.
                    If Not pNetwrk Is Nothing Then
                        Dim pWsContainer As IFeatureClassContainer = CType(pNetwrk, IFeatureClassContainer)
                        Dim a2 As Integer

                        ' Walks every class in the network and keeps only simple and complex edge
                        ' classes; for example, a network with one junction class and two edge
                        ' classes adds the two edge classes under keys 1 and 2.
                        For a2 = 0 To pWsContainer.ClassCount - 1
                            pFeatClass = pWsContainer.Class(a2)
                            If pFeatClass.FeatureType = esriFeatureType.esriFTComplexEdge Or pFeatClass.FeatureType = esriFeatureType.esriFTSimpleEdge Then
                                ApConfigGP.ReturnNumericFields(pFeatClass, uidHTable)

                                i_counter = i_counter + 1
                                layerCollection.Add(pFeatClass, i_counter)
                            End If
                        Next a2
                        ApConfigGP.ReturnCommonFields(layerCollection, uidHTable)
                        For Each value In uidHTable
                            inCodeDomain.AddStringCode(value, value)
                        Next

                    End If


                    ' The domain is assigned even when no network was found, in which case the
                    ' length field is left with no choices.
                    pFileParamEdit.Domain = inCodeDomain
                    'set to a first value
                    If pOutputGPValue.GetAsText = "" Then
                        If inCodeDomain.CodeCount > 0 Then
                            pFileParamEdit.Value = inCodeDomain.Value(0)
                        End If
                    End If

                End If
            End If

        Catch ex As Exception
            ' Errors are only logged; the parameters keep whatever was updated before the failure.
            ApConfig.Write2Log(ex.ToString)
        End Try

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                              ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                              ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Only queries the error state of the messages; no message is added or changed here.
            Messages.IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try

            ' Repeats the configuration lookup from ParameterInfo so m_apProgMgr is set for the
            ' map refresh at the end of a successful run.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            Dim pParamStr As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue

            Dim pfileParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pOutputGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim sGPJunct As String()
            ' Default used when the length field parameter is empty or blank.
            Dim lengthField As String = "shape_length"


            pParamStr = paramvalues.Element(m_junctionIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParamStr)

            pfileParam = paramvalues.Element(m_lengthfieldIndex)
            pOutputGPValue = m_gpUtilities.UnpackGPValue(pfileParam)

            ' The multivalue's text lists the selected layers separated by semicolons; for example
            ' "A;B" splits into two entries.
            If TypeOf (pGPValue) Is ESRI.ArcGIS.Geodatabase.IGPMultiValue Then

                Dim sGPValue As String = pGPValue.GetAsText
                If Not sGPValue = "" Then
                    sGPJunct = sGPValue.Split(CType(";", Char))
                    Dim N_sGPJunct As Integer = sGPJunct.Length

                End If
            End If


            ' A non-blank length field chosen by the user overrides the "shape_length" default.
            If Not pOutputGPValue.IsEmpty Then
                If Not pOutputGPValue.GetAsText = "" Then
                    lengthField = pOutputGPValue.GetAsText
                End If
            End If


            Dim inputlayerColle As New System.Collections.Hashtable

            Dim isError As Boolean = False
            Dim pJunctLayers As New ApLayers

            ' Each entry gets an ApLayer tagged "Junction", or "Junction0", "Junction1" and so on
            ' when more than one entry is given; two entries give Junction0 and Junction1.
            For i As Integer = 0 To sGPJunct.Length - 1
                Dim jLayerName As String = "Junction"
                If sGPJunct.Length > 1 Then
                    jLayerName = jLayerName & CStr(i)
                End If
                Dim pJunctLayer As ApLayer = pJunctLayers.Create(jLayerName, True, ApLayer.ApLayerType.TypeJunction, ApLayer.ApLayerCreation.CreateNew, Nothing, esriGeometryType.esriGeometryLine)
                Dim pJunctfields As ApFields = pJunctLayer.Fields
                ' Each junction layer is declared to need a LENGTHDOWN double field, flagged as
                ' one that must exist.
                Dim pJunctfield As ApField = pJunctfields.Create("LENGTHDOWN", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeDouble)
                pJunctfields.Add(pJunctfield, pJunctfield.TagName)


                ' The entry text is turned back into a feature layer value so it can be decoded
                ' like a parameter.
                pGPValue = m_gpUtilities.CreateParameterValue(sGPJunct(i), New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionInput)


                Dim JuncfLayer As IFeatureLayer

                Dim juncf As IFeatureClass
                ' The entry is first decoded as a map layer; if that throws or yields nothing, it
                ' is opened as a feature class from its text and wrapped in a new FeatureLayer, so
                ' both layer names and dataset paths are accepted.
                Try
                    JuncfLayer = m_gpUtilities.DecodeLayer(pGPValue)
                    If Not JuncfLayer Is Nothing Then juncf = JuncfLayer.FeatureClass
                Catch ex As Exception
                    JuncfLayer = Nothing
                End Try
                If JuncfLayer Is Nothing Then
                    juncf = m_gpUtilities.OpenFeatureClassFromString(pGPValue.GetAsText)
                    If Not juncf Is Nothing Then
                        JuncfLayer = New FeatureLayer
                        JuncfLayer.FeatureClass = juncf
                    End If
                End If
                ' Each failed check adds an error with code 2 and sets isError, but the loop goes
                ' on, so all bad entries are reported in one run.
                If JuncfLayer Is Nothing Then
                    message.AddError(2, "Feature layer not found for junction feature class " + sGPJunct(i) + ".")
                    isError = True
                ElseIf juncf Is Nothing Then

                    message.AddError(2, sGPJunct(i) + " is not a valid feature class.")
                    isError = True
                ElseIf (juncf.FeatureType = esriFeatureType.esriFTSimpleJunction = False) And (juncf.FeatureType = esriFeatureType.esriFTComplexJunction = False) Then

                    message.AddError(2, sGPJunct(i) + " is not a simple or complex junction feature class.")
                    isError = True
                Else
                    ' A valid entry is attached to its ApLayer, renamed to the class alias and
                    ' added to the collection under its tag.
                    pJunctLayer.pLayer = JuncfLayer
                    pJunctLayer.Name = juncf.AliasName
                    pJunctLayers.Add(pJunctLayer, pJunctLayer.TagName)
                End If
            Next

            ' The computation runs only when every entry passed the checks; otherwise only the
            ' collected errors are returned.
            If Not isError Then

                Dim msg As String

                ' msg comes back empty on success and carries the failure text otherwise.
                ArcHydroOp.CalculateLengthDownstreamForJunctions(pJunctLayers, lengthField, ApConfigBasic.ProgDebugLevel, trackcancel, message, msg)

                Dim pOuputParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
                pOuputParam = paramvalues.Element(m_outputIndex)

                ' A non-empty msg marks the output flag "False" and is reported as an error with
                ' code 2; an empty one marks it "True".
                If Not msg = "" Then
                    pOuputParam.Value.SetAsText("False")
                    message.AddError(2, msg)
                Else
                    pOuputParam.Value.SetAsText("True")

                    'Refresh the map
                    If (Not ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml") Is Nothing) Then
                        m_apProgMgr.pMxDoc.ActiveView.Refresh()
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception is logged and also reported in full as an error with code 2; the
            ' output flag is left unset in that case.
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        End Try
    End Sub
End Class
