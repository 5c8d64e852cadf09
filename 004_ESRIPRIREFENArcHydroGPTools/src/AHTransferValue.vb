' Implements a geoprocessing tool that computes, for every feature of a target feature class, a
' weighted sum of a numeric field taken from a source feature class. The weights come from an
' intersect feature class whose KEYFROM and KEYTO fields point at the source and target HydroIDs
' and whose PCTTO field holds a percentage. ParameterInfo builds the five parameters and records
' their positions, and Validate and UpdateParameters keep the derived output schema in step with
' the chosen transfer field. Execute resolves the three layers through the ArcHydroTools.xml
' configuration, adds the transfer field to the target when it is missing, joins the intersect
' class to both sides in memory, and writes each result inside batched edit sessions.
' m_gpUtilities is created only in ParameterInfo, so that property must have run before Validate,
' UpdateParameters or Execute use it.
#Region "Imports"
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Framework

#End Region


Public Class AHTransferValue
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "GUIDs"
    Public Const ClassId As String = "f8988937-e0bb-485a-8319-297f42639821"
    Public Const InterfaceId As String = "46341ec2-37c4-405c-a2ca-5dda32fa13d8"
    Public Const EventsId As String = "09f601bb-c25a-4461-8254-572953cb210c"
#End Region

    ''' <summary>
    ''' Metadata file name handed back by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "WeightedAverage_archydro.xml"
    ''' <summary>
    ''' Held as Long but handed out through the Integer HelpContext property; the value fits in an
    ''' Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60050006

    ''' <summary>
    ''' Created lazily in ParameterInfo and shared by Validate, UpdateParameters and Execute for
    ''' validation, packing and unpacking values, and edit sessions.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter definitions that InternalValidate checks values against; Validate first fills it
    ''' from ParameterInfo, and UpdateParameters then replaces it with the latest value array.
    ''' </summary>
    Private m_parameters As IArray

    Dim m_geoProcessor As GeoProcessor = New GeoProcessor

    ''' <summary>
    ''' Full path of ArcHydroTools.xml, set only when no program manager is found in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name used as the project name in layer lookups; set only when a program manager
    ''' already exists in the map, otherwise it keeps its earlier value.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Program manager that drives the configuration lookups, either found in the open map or built
    ''' fresh from the XML file.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Configuration node name passed to GetProgMgrInMap, replaced by the result of LoadXml
    ''' whenever the XML file is loaded.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the array built by ParameterInfo: 0 from features, 1 transfer field, 2 to
    ''' features, 3 intersect features, 4 output. UpdateParameters reads values through these
    ''' fields, while Execute uses the same positions as literals.
    ''' </summary>
    Private m_fromTransferFieldIndex As Integer
    Private m_fromFeatureIndex As Integer
    Private m_toFeatureIndex As Integer
    Private m_intersectFeatureIndex As Integer
    Private m_outFeatureIndex As Integer

#Region "IFunction2 Implementations"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "WeightedAverage"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Weighted Average"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Created once and reused; later calls keep the first instance.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass()
                End If

                'Look for ApProgMgr in Map
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                Dim apLyrName As String
                ' Without a program manager in the map, the configuration is read from
                ' ArcHydroTools.xml in the application folder and the node name comes from that
                ' load. Otherwise the project name is taken from the map, so that layer lookups
                ' target that map.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml" 'Get the path to the ArchHydro xml 
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)   'Load the ArcHydroTools.xml file into m_progMgr
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'Create a new ESRI array for the parameter info  
                Dim [paramArray] As IArray = New ArrayClass()
                Dim fromFeatureParam As IGPParameterEdit3 = New GPParameterClass()
                Dim outFeatureParam As IGPParameterEdit3 = New GPParameterClass()
                Dim defaultDomain As IGPDomain
                Dim pApLayer As ApLayer

                'From Feature Class
                '============================================
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", apLyrName, True, ApLayer.ApLayerType.ApFeatureDatasetLayer, esriGeometryType.esriGeometryPoint)
                ' GetApLayer looks up the layer configured under the IntersectFrom tag, and the
                ' new parameter takes its default from that layer; the same pattern repeats for
                ' IntersectTo and IntersectPoly below.
                fromFeatureParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_from_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(fromFeatureParam)
                ' Must match the Add order above, because Execute and UpdateParameters read
                ' parameters by position.
                m_fromFeatureIndex = 0

                'From Transfer Attribute
                '===========================================
                defaultDomain = ApConfigGP.ReturnNumericFieldDomain()
                ' fromFeatureParam is reused for each new parameter once the previous one has been
                ' added to the array.
                fromFeatureParam = New GPParameterClass
                fromFeatureParam.DataType = New FieldTypeClass
                fromFeatureParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                fromFeatureParam.DisplayName = "From Transfer Value Field"
                fromFeatureParam.Name = "from_transfer_field"
                fromFeatureParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The dependency on in_from_features makes the field choice come from the chosen
                ' source features, limited by the domain returned by ReturnNumericFieldDomain.
                fromFeatureParam.AddDependency("in_from_features")
                fromFeatureParam.Enabled = True
                fromFeatureParam.Domain = defaultDomain
                [paramArray].Add(fromFeatureParam)
                m_fromTransferFieldIndex = 1

                'To Feature Class
                '===========================================
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", apLyrName, True, ApLayer.ApLayerType.ApFeatureDatasetLayer, esriGeometryType.esriGeometryPoint)
                fromFeatureParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_to_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(fromFeatureParam)
                m_toFeatureIndex = 2

                'Intersect Feature Class
                '===========================================
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", apLyrName, True, ApLayer.ApLayerType.ApFeatureDatasetLayer, esriGeometryType.esriGeometryPoint)
                fromFeatureParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_intersect_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(fromFeatureParam)
                m_intersectFeatureIndex = 3

                ' Derived output that the user does not enter; UpdateParameters fills its schema.
                outFeatureParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                [paramArray].Add(outFeatureParam)
                m_outFeatureIndex = 4

                ' On an exception the Get logs the error and falls through, returning Nothing,
                ' which Validate would then store in m_parameters.
                Return [paramArray]
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on every call, success or failure, so COM wrappers created while building
                ' the parameters are finalized.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                             ByVal updateValues As Boolean, _
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        ' Definitions come from ParameterInfo the first time; UpdateParameters may change values
        ' only when updateValues is True; InternalValidate then checks values against definitions,
        ' and UpdateMessages sees the result before it is returned.
        Try
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            If updateValues = True Then UpdateParameters(paramvalues, envMgr)
            Dim pMessage As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pMessage)
            Return pMessage
        Catch ex As Exception
            ' Any failure is logged and returned as a single error message with code 2 instead of
            ' propagating to the caller.
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Dim pMsgs As IGPMessages
        Dim pFromRelClass As IRelationshipClass
        Dim pToRelClass As IRelationshipClass
        Dim poCursor As IFeatureCursor
        Dim localFeature As IFeature
        Dim gpParam As IGPParameter
        Dim pTableApLayer As ApLayer
        Dim pGPValue As IGPValue


        Dim processMsg As String
        Dim nameString As String

        Dim inFromFeatureClass As IGPValue
        Dim inToFeatureClass As IGPValue
        Dim inIntersectFeatureClass As IGPValue
        Dim inFieldName As IGPValue
        Dim pTableList As Hashtable
        Dim pFieldApLayer As ApLayer
        Dim pApTableInfo As ApLayers
        Dim pApField As ApField

        Dim pToApLayers As ApLayers
        Dim pFromApLayer As ApLayer
        Dim pFromFC As IFeatureClass
        Dim pToApLayer As ApLayer
        Dim pToFC As IFeatureClass
        Dim pIntersectApLayer As ApLayer
        Dim pIntersectFC As IFeatureClass

        Dim sIntersectLayerPath As String
        Dim pFromID As ApField
        Dim pToID As ApField
        Dim lFromID As Long
        Dim lToID As Long
        Dim pIntersectKeyFrom As ApField
        Dim pIntersectKeyTo As ApField
        Dim pIntersectPctTo As ApField
        Dim lIntersectPctTo As Long
        Dim lFromFieldIndex As Long
        Dim lToFieldIndex As Long
        Dim pToFeature As IFeature
        Dim pRelatedFeatures As ISet
        Dim pFromFeature2 As IFeature
        Dim pToFeatureValueObject As Object
        Dim pFromFeatureValueObject As Object
        Dim pCalculatedValue As Double
        Dim editCount As Long = 0

        Try
            ' A first validation pass, without updates, decides which inputs need repair.
            pMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

#Region "Pre-Processing/Check"
            Dim lookForNullOrEmptyValue As Boolean = False
            If pMsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                lookForNullOrEmptyValue = True
            End If

#Region "UpdateParameters"
            ' The code treats message i as belonging to parameter i, so an error at 0, 2 or 3
            ' marks that feature input as invalid; it is replaced with the layer configured under
            ' the matching tag before validation runs again.
            If pMsgs.GetMessage(0).IsError = True Then
                gpParam = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(gpParam)
                pTableApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", nameString, True, ApLayer.ApLayerType.ApFeatureDatasetLayer, esriGeometryType.esriGeometryPoint)
                pGPValue = ApConfigGP.GPValueFromApLayer(nameString, pTableApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, gpParam)
                lookForNullOrEmptyValue = True
            End If

            If pMsgs.GetMessage(2).IsError = True Then
                gpParam = paramvalues.Element(2)
                m_gpUtilities.UnpackGPValue(gpParam)
                pTableApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", nameString, True, ApLayer.ApLayerType.ApFeatureDatasetLayer, esriGeometryType.esriGeometryPoint)
                pGPValue = ApConfigGP.GPValueFromApLayer(nameString, pTableApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, gpParam)
                lookForNullOrEmptyValue = True
            End If

            If pMsgs.GetMessage(3).IsError = True Then
                gpParam = paramvalues.Element(3)
                m_gpUtilities.UnpackGPValue(gpParam)
                pTableApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", nameString, True, ApLayer.ApLayerType.ApFeatureDatasetLayer, esriGeometryType.esriGeometryPoint)
                pGPValue = ApConfigGP.GPValueFromApLayer(nameString, pTableApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, gpParam)
                lookForNullOrEmptyValue = True
            End If

#End Region

            ' Validation is repeated after any repair or first-pass error, so the checks below see
            ' the repaired values.
            If lookForNullOrEmptyValue = True Then
                pMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' Reset so that the flag now records only errors that remain after repair.
            lookForNullOrEmptyValue = False

            '**************************************************************************************
            'Check the outputs from validation
            If pMsgs.GetMessage(0).IsError = True Then
                message.AddError(2, "in_from_features not defined properly.")
                lookForNullOrEmptyValue = True
            End If
            If pMsgs.GetMessage(1).IsError = True Then
                message.AddError(2, "uniqueid_field_transfer not defined properly.")
                lookForNullOrEmptyValue = True
            End If
            If pMsgs.GetMessage(2).IsError = True Then
                message.AddError(2, "in_to_features not defined properly.")
                lookForNullOrEmptyValue = True
            End If
            If pMsgs.GetMessage(3).IsError = True Then
                message.AddError(2, "in_intersect_features not defined properly.")
                lookForNullOrEmptyValue = True
            End If

#End Region

            'Get the value entered for the check field
            If lookForNullOrEmptyValue = True Then
                ' The Finally block still runs on this Return; no edit session has been opened
                ' yet.
                Return
            Else
                'Get values from gp parameters
                gpParam = paramvalues.Element(0)
                inFromFeatureClass = m_gpUtilities.UnpackGPValue(gpParam)

                gpParam = paramvalues.Element(1)
                inFieldName = m_gpUtilities.UnpackGPValue(gpParam)

                gpParam = paramvalues.Element(2)
                inToFeatureClass = m_gpUtilities.UnpackGPValue(gpParam)

                gpParam = paramvalues.Element(3)
                inIntersectFeatureClass = m_gpUtilities.UnpackGPValue(gpParam)

                'Create the master table containing all the fields from each table and related records
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Repeats the lookup done in ParameterInfo, so layer resolution below uses the
                ' program manager that is current at run time.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml" 'Get the path to the ArchHydro xml 
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)   'Load the ArcHydroTools.xml file into m_progMgr
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'Create the field collection needed for the master table. Set the physical layer names
                'along with the fields we will need from each layer.
                pTableList = New Hashtable
                ' pApTableInfo lists, per tag, the fields each layer must supply, and pTableList
                ' maps the same tag to the user's GP value; GetApLayersByGPValueCollection
                ' combines both to resolve the actual layers and field names.
                pApTableInfo = New ApLayers
                pFieldApLayer = pApTableInfo.Create("IntersectFrom", True)
                With pFieldApLayer.Fields
                    pApField = .Create("HYDROID")
                    .Add(pApField, pApField.TagName)
                End With
                pApTableInfo.Add(pFieldApLayer, pFieldApLayer.TagName)
                pTableList.Add(pFieldApLayer.TagName, inFromFeatureClass)

                pFieldApLayer = pApTableInfo.Create("IntersectTo", True)
                With pFieldApLayer.Fields
                    pApField = .Create("HYDROID")
                    .Add(pApField, pApField.TagName)
                End With
                pApTableInfo.Add(pFieldApLayer, pFieldApLayer.TagName)
                pTableList.Add(pFieldApLayer.TagName, inToFeatureClass)

                ' The intersect layer must supply its HydroID, both keys and both percentages,
                ' although only KEYFROM, KEYTO and PCTTO are read below.
                pFieldApLayer = pApTableInfo.Create("IntersectPoly", True)
                With pFieldApLayer.Fields
                    pApField = .Create("HYDROID")
                    .Add(pApField, pApField.TagName)
                    pApField = .Create("KEYFROM")
                    .Add(pApField, pApField.TagName)
                    pApField = .Create("KEYTO")
                    .Add(pApField, pApField.TagName)
                    pApField = .Create("PCTFROM")
                    .Add(pApField, pApField.TagName)
                    pApField = .Create("PCTTO")
                    .Add(pApField, pApField.TagName)
                End With
                pApTableInfo.Add(pFieldApLayer, pFieldApLayer.TagName)
                pTableList.Add(pFieldApLayer.TagName, inIntersectFeatureClass)

                ' Resolution failures come back as text in processMsg, and a non-empty message
                ' aborts the run.
                pToApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApTableInfo, pTableList, processMsg)

                If processMsg <> "" Then
                    message.AddError(2, processMsg)
                    Return
                End If

#Region "Local Variable Setting and Testing"
                pFromApLayer = pToApLayers.GetApLayerByTagName("IntersectFrom")
                ' Each cast requires the resolved layer to be a feature layer.
                pFromFC = CType(pFromApLayer.pLayer, IFeatureLayer).FeatureClass

                pToApLayer = pToApLayers.GetApLayerByTagName("IntersectTo")
                pToFC = CType(pToApLayer.pLayer, IFeatureLayer).FeatureClass

                pIntersectApLayer = pToApLayers.GetApLayerByTagName("IntersectPoly")
                pIntersectFC = CType(pIntersectApLayer.pLayer, IFeatureLayer).FeatureClass
                ApConfigGP.GetApLayerFullPath(pIntersectApLayer, sIntersectLayerPath)

                ' Tags map to the field names configured for each layer, so the real names are
                ' read from the ApField objects rather than assumed.
                pFromID = pFromApLayer.Fields.GetApFieldByTagName("HYDROID")
                pToID = pToApLayer.Fields.GetApFieldByTagName("HYDROID")

                lToFieldIndex = pToFC.FindField(inFieldName.GetAsText)
                ' When the target lacks the transfer field, a field of the same type as the source
                ' field is added, and its name is echoed as a message.
                If lToFieldIndex < 0 Then
                    Dim pTempField As IField = pFromFC.Fields.Field(pFromFC.FindField(inFieldName.GetAsText))
                    Dim pNewField As IFieldEdit = New Field
                    pNewField.Type_2 = pTempField.Type
                    pNewField.Name_2 = inFieldName.GetAsText
                    message.AddMessage(inFieldName.GetAsText)
                    pToFC.AddField(pNewField)
                End If

                ' Looked up again so the index is valid whether or not the field was just added.
                lToFieldIndex = pToFC.FindField(inFieldName.GetAsText)
                lFromFieldIndex = pFromFC.FindField(inFieldName.GetAsText)
                lFromID = pFromFC.FindField(pFromID.Name)
                lToID = pToFC.FindField(pToID.Name)

                pIntersectKeyFrom = pIntersectApLayer.Fields.GetApFieldByTagName("KEYFROM")
                pIntersectKeyTo = pIntersectApLayer.Fields.GetApFieldByTagName("KEYTO")

                pIntersectPctTo = pIntersectApLayer.Fields.GetApFieldByTagName("PCTTO")
                ' Index of the percentage field on the intersect class; it is read from the
                ' intersect features returned by the 'to' relationship.
                lIntersectPctTo = pIntersectFC.FindField(pIntersectPctTo.Name)
#End Region
                message.AddMessage("Joining 'from' feature class...")
                ' Both joins use the intersect class as origin: KEYFROM matches the source HydroID
                ' and KEYTO matches the target HydroID, so an intersect feature can reach its
                ' source and its target through the two in-memory relationship classes.
                pFromRelClass = GDBHelper.JoinObjectClassesInMemory(pIntersectFC, pFromFC, esriRelCardinality.esriRelCardinalityOneToOne, pIntersectKeyFrom.Name, pFromID.Name, processMsg)

                message.AddMessage("Joining 'to' feature class...")
                pToRelClass = GDBHelper.JoinObjectClassesInMemory(pIntersectFC, pToFC, esriRelCardinality.esriRelCardinalityOneToOne, pIntersectKeyTo.Name, pToID.Name, processMsg)

                message.AddMessage("Transferring value...")
                ' Edits to the target run inside an edit session that is opened here and closed
                ' after the loop or every 1000 stores.
                m_gpUtilities.SetupEditSession(pToFC)
                ' A Nothing filter returns every target feature; False asks for a non-recycling
                ' cursor, so each feature is a separate object that can be stored while the cursor
                ' advances.
                poCursor = pToFC.Search(Nothing, False)

                'Loop through each feature in the table
                localFeature = poCursor.NextFeature
                Do
                    'Break If the localFeature is empty
                    If localFeature Is Nothing Then Exit Do

                    ' Starting from the target feature, the 'to' relationship returns the
                    ' intersect features whose KEYTO equals its HydroID, and pToFeature holds
                    ' those intersect features.
                    pRelatedFeatures = pToRelClass.GetObjectsRelatedToObject(localFeature)
                    pRelatedFeatures.Reset()
                    pToFeature = pRelatedFeatures.Next

                    'Instantiate number to calculate value
                    pCalculatedValue = 0.0

                    ' Sums PCTTO/100 times the source value over all intersect features; for
                    ' example, PCTTO values of 60 and 40 whose sources hold 10 and 20 give 0.6*10
                    ' + 0.4*20 = 14. A piece with a null percentage, no source or a null source
                    ' value adds nothing, and a target with no pieces gets 0.
                    Do While pToFeature IsNot Nothing
                        pToFeatureValueObject = pToFeature.Value(lIntersectPctTo)
                        If Not IsDBNull(pToFeatureValueObject) Then
                            ' Each intersect feature is followed back through the 'from'
                            ' relationship to its source feature, and only the first related
                            ' source is used.
                            Dim pFromRelatedFeatures As ISet = pFromRelClass.GetObjectsRelatedToObject(pToFeature)
                            pFromRelatedFeatures.Reset()
                            pFromFeature2 = pFromRelatedFeatures.Next
                            If pFromFeature2 IsNot Nothing Then
                                pFromFeatureValueObject = pFromFeature2.Value(lFromFieldIndex)
                                If Not IsDBNull(pFromFeatureValueObject) Then
                                    ' The arithmetic runs on Object values through late binding,
                                    ' so both fields must hold numbers.
                                    pCalculatedValue = pCalculatedValue + (pToFeatureValueObject / 100) * pFromFeatureValueObject
                                End If
                            End If
                            ' Released on every pass so its COM object is freed without waiting
                            ' for garbage collection.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFromRelatedFeatures)
                        End If
                        pToFeature = pRelatedFeatures.Next
                    Loop

                    'Calculate
                    localFeature.Value(lToFieldIndex) = pCalculatedValue

                    'Save Changes
                    localFeature.Store()

                    ' Every 1000 stores the edit session is closed and reopened, with a forced
                    ' collection in between; for example, 2500 targets give two cycles, and the
                    ' last 500 edits are closed by the cleanup after the loop.
                    editCount = editCount + 1
                    If editCount = 1000 Then
                        m_gpUtilities.CleanupEditSession(False)
                        System.GC.Collect()
                        System.GC.WaitForPendingFinalizers()
                        m_gpUtilities.SetupEditSession(pToFC)
                        editCount = 0
                    End If

                    ' The related set is released on each iteration before the next feature is
                    ' fetched.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pRelatedFeatures)
                    pRelatedFeatures = Nothing

                    'Get the next row
                    localFeature = poCursor.NextFeature
                Loop
            End If

            ' Closes the session after the loop, covering the edits made since the last 1000-store
            ' cycle.
            m_gpUtilities.CleanupEditSession(False)
        Catch ex As Exception
            ' On failure the full exception text goes to the tool messages, and the session is
            ' cleaned up with True instead of the False used on the normal path.
            message.AddError(2, ex.ToString)
            m_gpUtilities.CleanupEditSession(True)
        Finally
            ' The cursor and both relationship classes are released whether the run succeeded,
            ' failed or returned early; each one is checked for Nothing because an early Return
            ' leaves them unset.
            If poCursor IsNot Nothing Then
                Marshal.ReleaseComObject(poCursor)
                poCursor = Nothing
            End If
            If pFromRelClass IsNot Nothing Then
                Marshal.ReleaseComObject(pFromRelClass)
                pFromRelClass = Nothing
            End If
            If pToRelClass IsNot Nothing Then
                Marshal.ReleaseComObject(pToRelClass)
                pToRelClass = Nothing
            End If

        End Try
    End Sub


    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The factory is asked for the name registered under WeightedAverage, the same string
            ' that Name returns, so the two must change together.
            Dim toolFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            Return toolFactory.GetFunctionName("WeightedAverage")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
        ' Reports the tool as licensed without any license check.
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

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                              ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                              ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements _
                              ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        ' Adds no messages of its own; any exception here is only logged, so Validate still
        ' returns the validation messages it received.
        Try
            CType(Messages, IGPMessage).IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements _
                                ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        ' Runs from Validate when updateValues is True. It stores paramvalues in m_parameters, so
        ' later InternalValidate calls check against these values, and it does nothing further
        ' until from features are chosen.
        Try
            m_parameters = paramvalues

            Dim featureParam As IGPParameter = paramvalues.Element(m_fromFeatureIndex)
            Dim fromFeatureGPValue As IGPValue = m_gpUtilities.UnpackGPValue(featureParam)
            If Not fromFeatureGPValue.IsEmpty Then
                Dim outGPFeatureParam As IGPParameter = paramvalues.Element(m_outFeatureIndex)
                Dim outGPFeatureValue As IGPValue = m_gpUtilities.UnpackGPValue(outGPFeatureParam)
                ' The output properties are first derived from the from features and packed into
                ' the output parameter.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, fromFeatureGPValue, outGPFeatureValue)
                m_gpUtilities.PackGPValue(outGPFeatureValue, outGPFeatureParam)

                ' Transfer field name as entered; its type is copied from the field of the same
                ' name in the from features.
                Dim ifField As String = CType(paramvalues.Element(m_fromTransferFieldIndex), IGPParameter).Value.GetAsText
                Dim outGPFeatureParam2 As IGPParameter = paramvalues.Element(m_toFeatureIndex)
                ' The target value is cloned, so the schema change is made on a copy and the
                ' target's own schema stays unedited.
                Dim outGPFeatureValue2 As IGPValue = CType(CType(m_gpUtilities.UnpackGPValue(outGPFeatureParam2), IClone).Clone(), IGPValue)
                ' DecodeDETable gives the editable schema of the cloned target; when it is
                ' Nothing, the output keeps the value packed from the from features.
                Dim pDET As IDETable = m_gpUtilities.DecodeDETable(outGPFeatureValue2)
                Dim pTempField As IField = m_gpUtilities.FindField(fromFeatureGPValue, ifField)

                If Not pDET Is Nothing Then
                    ' The field is added only when the target lacks it, so choosing a field the
                    ' target already has leaves the schema unchanged.
                    If m_gpUtilities.FindField(outGPFeatureValue2, ifField) Is Nothing Then
                        Dim pFieldsEdit As IFieldsEdit = pDET.Fields
                        Dim pFieldEdit As IFieldEdit = New FieldClass()
                        pFieldEdit.Name_2 = ifField
                        pFieldEdit.Type_2 = pTempField.Type
                        pFieldsEdit.AddField(pFieldEdit)
                        pDET.Fields = pFieldsEdit
                    End If

                    ' The edited schema is packed into the derived output parameter, so it shows
                    ' the transfer field.
                    outGPFeatureParam = paramvalues.Element(m_outFeatureIndex)
                    ' This second pack at the same output position replaces the value packed from
                    ' the from features above.
                    m_gpUtilities.PackGPValue(outGPFeatureValue2, outGPFeatureParam)
                End If
            End If
        Catch ex As Exception
            ' Failures are only logged, which leaves the parameters as they were when the
            ' exception occurred.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

#End Region

#Region "Hide from ArcGIS"
    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                        ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
    End Sub

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
    End Function

    Private ReadOnly Property HelpContext1() As Integer
        Get
        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
    End Function

    Private ReadOnly Property MetadataFile1() As String
        Get
        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get
        End Get
    End Property

    Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                              ByVal updateValues As Boolean, _
                              ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
    End Function
#End Region

End Class
