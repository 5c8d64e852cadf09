' Implements a geoprocessing tool that writes onto each to-feature a percentage-weighted sum of a
' numeric field read from from-features. ParameterInfo builds five parameters and seeds the three
' feature inputs from layers stored under the IntersectFrom, IntersectTo and IntersectPoly tags of
' the configuration document named by the ahdocument environment value. Validate and Execute both
' swap any failing feature input for its configured layer and then validate again; Validate also
' adds the transfer field to the derived output. Execute saves the chosen inputs back into the
' configuration and joins the intersect polygons to both feature classes on HydroID keys. For each
' to-feature it then sums PctTo/100 times the from value over that feature's intersect pieces.
' ParameterInfo must run before Validate or Execute, because it creates m_gpUtilities and the
' configuration state they use.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.GDBHelper
Imports System
Imports System.Data
Imports ApFramework9
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices



''' <summary>
''' The three GUIDs are the COM class, interface and event identifiers, and the ProgId is the name
''' used to create the tool through COM.
''' </summary>
<ComClass("f8988937-e0bb-485a-8319-297f42639821", "46341ec2-37c4-405c-a2ca-5dda32fa13d8", "09f601bb-c25a-4461-8254-572953cb210c"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHTransferValue")> _
Public Class AHTransferValue
    Implements IGPFunction

    ''' <summary>
    ''' Created only in ParameterInfo; Validate and Execute use it without creating it.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Cached parameter definitions filled lazily by Validate. The InternalValidate calls in
    ''' Validate and Execute check the user's values against this array.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "WeightedAverage_archydro.xml" 'name of the medata file
    ''' <summary>
    ''' Returned as-is by HelpContext, which narrows it to Integer; the value fits that range.
    ''' </summary>
    Private m_helpContextID As Long = 60050006 'Corresponds to the VB topic in chm file

    ''' <summary>
    ''' Path of the configuration document, taken from the ahdocument environment value and passed
    ''' through CheckAndCreateAHD.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Node name returned by LoadXml. Every GetApLayer and UpdateApLayerNode call uses it to find
    ''' the layer entries.
    ''' </summary>
    Private m_configNodeName As String
    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Used only to read the ahdocument and ahprojectname environment values.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor

    Public Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub

#Region "IGPFunction Members"

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            ' Must match the name passed to GetFunctionName in FullName, so the factory resolves
            ' this tool.
            Name = "WeightedAverage"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            DisplayName = "Weighted Average"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim sApName As String
                ' Every call to this property replaces the utilities object and reloads the
                ' configuration, so Validate and Execute see the state from the latest load.
                m_gpUtilities = New GPUtilities
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                ' The document name read from the environment may be empty. The returned name, not
                ' the raw environment value, is what LoadXml opens.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApProgWorkMgr
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Dim gpParameters As IArray = New ESRI.ArcGIS.esriSystem.Array

                'in_from_features 0
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", sApName)
                ' Parameter 0 gets its type and default from the layer configured under
                ' IntersectFrom. The parameter order 0–4 is relied on by the index-based access in
                ' Validate and Execute.
                Dim gpParam As IGPParameterEdit = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_from_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParameters.Add(gpParam)

                'from_transfer_field 1
                Dim d As IGPDomain = ApConfigGP.ReturnNumericFieldDomain()
                ' Parameter 1 is a field chosen from parameter 0. The dependency fills the field
                ' list from that input, and the domain from ReturnNumericFieldDomain limits which
                ' fields can be picked.
                gpParam = New GPParameter
                With gpParam
                    .DataType = New FieldType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "From Transfer Value Field"
                    .Name = "from_transfer_field"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .AddDependency("in_from_features")
                    .Enabled = True
                    .Domain = d
                End With
                gpParameters.Add(gpParam)

                'in_to_features 2
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", sApName)
                ' Parameter 2 holds the features that receive the computed value, seeded from the
                ' IntersectTo layer.
                gpParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_to_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParameters.Add(gpParam)

                'in_intersect_features 3
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", sApName)
                ' Parameter 3 holds the intersect polygons that carry the KeyFrom, KeyTo and PctTo
                ' fields, seeded from the IntersectPoly layer.
                gpParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_intersect_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParameters.Add(gpParam)

                'output_featureclass 4
                Dim gpParamEdit As IGPParameterEdit = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                ' Parameter 4 is a derived output. It has no user value, and its schema is filled
                ' by Validate.
                gpParameters.Add(gpParamEdit)

                ParameterInfo = gpParameters
            Catch ex As Exception
                ' If any configuration lookup throws, the tool reports no parameters instead of
                ' raising the error to the caller.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property
  

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            ' The first validation builds the parameter definitions. Later calls reuse them and do
            ' not reload the configuration.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo

            ' Returns one message per parameter, in parameter order, so GetMessage(i) reports on
            ' paramvalues.Element(i).
            Dim validateMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Dim message As IGPMessage = validateMessages.GetMessage(0)
            Dim updateParameter As Boolean = False
            ' If the from-features input is invalid, it is replaced with the layer configured
            ' under IntersectFrom. For example, an empty input gets the configured layer when the
            ' tool dialog opens.
            If message.IsError Then
                Dim gpParam As IGPParameter = paramvalues.Element(0)
                Dim currentValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

                Dim sApName As String
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", sApName)
                Dim gpValue As IGPValue = ApConfigGP.GPValueFromApLayer(sApName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                updateParameter = True
            End If

            ' The same fallback for the to-features input (index 2) uses the IntersectTo layer.
            ' Index 1, the field, has no such fallback.
            message = validateMessages.GetMessage(2)
            If message.IsError Then
                Dim gpParam As IGPParameter = paramvalues.Element(2)
                Dim currentValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

                Dim sApName As String
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", sApName)
                Dim gpValue As IGPValue = ApConfigGP.GPValueFromApLayer(sApName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                updateParameter = True
            End If

            ' The same fallback for the intersect input (index 3) uses the IntersectPoly layer.
            message = validateMessages.GetMessage(3)
            If message.IsError Then
                Dim gpParam As IGPParameter = paramvalues.Element(3)
                Dim currentValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

                Dim sApName As String
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", sApName)
                Dim gpValue As IGPValue = ApConfigGP.GPValueFromApLayer(sApName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                updateParameter = True
            End If

            If updateParameter = True Then
                ' Validation runs again so the returned messages describe the substituted values,
                ' not the errors that triggered the substitution.
                validateMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' The output schema is built only when every parameter is valid, because the steps
            ' below read values from parameters 0, 1 and 2.
            If validateMessages.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError Then
            Else
                Dim gpParam As IGPParameter = paramvalues.Element(0)
                Dim inFromGPValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                gpParam = paramvalues.Element(1)
                ' The chosen field is handled by name. The same name is looked up in both the from
                ' and to data.
                Dim sHasFrom As String = gpParam.Value.GetAsText
                gpParam = paramvalues.Element(2)
                Dim inToGPVAlue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

                ' The field is added to a clone of the to-features value. The clone is packed into
                ' the derived output 4, so the output schema shows the transfer field, and
                ' parameter 2 stays unedited.
                Dim inToClone As IClone = CType(inToGPVAlue, IClone)
                Dim cloneDETable As IGPValue = inToClone.Clone
                Dim deTable As IDETable = m_gpUtilities.DecodeDETable(cloneDETable)
                ' Looks up the field in the from input, so its type can be copied if the to data
                ' lacks it.
                Dim gpFrom As IField = m_gpUtilities.FindField(inFromGPValue, sHasFrom)
                If Not (deTable Is Nothing) Then
                    Dim gpTo As IField = m_gpUtilities.FindField(cloneDETable, sHasFrom)
                    ' If the to data already has a field with this name, it is left alone and the
                    ' computed values will go into it; otherwise a field of the same type is added
                    ' to the clone.
                    If gpTo Is Nothing Then
                        ''add the field now
                        Dim deFields As IFields = deTable.Fields
                        Dim deFieldsEdit As IFieldsEdit = CType(deFields, IFieldsEdit)
                        Dim deFieldEdit As IFieldEdit = New Field
                        deFieldEdit.Name = sHasFrom
                        deFieldEdit.Type = gpFrom.Type
                        deFieldsEdit.AddField(deFieldEdit)
                        ' The edited field collection is assigned back to the table description so
                        ' the clone carries the new field.
                        deTable.Fields = deFieldsEdit
                    End If
                    'now update field in index 4
                    Dim gpParamUpdateFIeld As IGPParameter = paramvalues.Element(4)
                    ' Writing the clone into parameter 4 makes later tools in a model see the
                    ' transfer field on this tool's output.
                    m_gpUtilities.PackGPValue(cloneDETable, gpParamUpdateFIeld)
                End If
            End If

            Validate = validateMessages

        Catch ex As Exception
            ' A failure during validation is returned as an error message.
            Dim errMessages As IGPMessages = New GPMessages
            ' The text of the caught exception becomes the only message returned.
            errMessages.AddError(2, ex.ToString)
            Validate = errMessages
        End Try
    End Function


    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim outfeats As IFeatureCursor = Nothing
        Try
            ' Reuses the parameter definitions cached by Validate and checks the values without
            ' updating them.
            Dim retMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim pMessage As IGPMessage
            Dim gpParam As IGPParameter
            Dim updateParameter As Boolean = False

            'check for errors and update apLayer
            'check for errors
            If retMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' This flag is set here, but the per-parameter checks below decide whether
                ' validation runs again.
                updateParameter = True
            End If

            'update apLayer if error, use in_from_features 
            pMessage = retMessages.GetMessage(0)
            ' The same fallback as in Validate: a failing input is replaced with its configured
            ' layer so a run from a script or model can still use the document's layers.
            If pMessage.IsError Then
                gpParam = CType(paramvalues.Element(0), IGPParameter)
                Dim currentValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                Dim sApName As String
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", sApName)
                Dim gpValue As IGPValue = ApConfigGP.GPValueFromApLayer(sApName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                updateParameter = True
            End If
            pMessage = retMessages.GetMessage(2)
            If pMessage.IsError Then
                gpParam = CType(paramvalues.Element(2), IGPParameter)
                Dim currentValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                Dim sApName As String
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", sApName)
                Dim gpValue As IGPValue = ApConfigGP.GPValueFromApLayer(sApName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                updateParameter = True
            End If
            pMessage = retMessages.GetMessage(3)
            If pMessage.IsError Then
                gpParam = CType(paramvalues.Element(3), IGPParameter)
                Dim currentValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                Dim sApName As String
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", sApName)
                Dim gpValue As IGPValue = ApConfigGP.GPValueFromApLayer(sApName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                updateParameter = True
            End If
            If updateParameter = True Then
                ' After substitution, the checks below judge the updated values.
                retMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reused, now to mark a fatal parameter error.
            updateParameter = False
            'early exit
            pMessage = retMessages.GetMessage(0)
            ' Each of the four inputs that still fails adds its own error, so every bad parameter
            ' is reported before the early exit.
            If pMessage.IsError Then message.AddError(2, "in_from_features not defined properly.") : updateParameter = True
            pMessage = retMessages.GetMessage(1)
            If pMessage.IsError Then message.AddError(2, "uniqueid_field_transfer not defined properly.") : updateParameter = True
            pMessage = retMessages.GetMessage(2)
            If pMessage.IsError Then message.AddError(2, "in_to_features not defined properly.") : updateParameter = True
            pMessage = retMessages.GetMessage(3)
            If pMessage.IsError Then message.AddError(2, "in_intersect_features not defined properly.") : updateParameter = True

            ' Nothing has been read or changed yet, so leaving here leaves the data and the
            ' configuration as they were.
            If updateParameter = True Then
                Exit Sub
            End If
            Dim fcInFromFeatures As IFeatureClass
            gpParam = paramvalues.Element(0)
            Dim inFromGPValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' Only the feature class is needed for the from and intersect inputs; any layer query
            ' filter on them is discarded.
            m_gpUtilities.DecodeFeatureLayer(inFromGPValue, fcInFromFeatures, Nothing)

            gpParam = paramvalues.Element(1)
            Dim inFromFieldGPValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            Dim fcInToFeatures As IFeatureClass
            Dim inToQueryFilter As IQueryFilter
            gpParam = paramvalues.Element(2)
            Dim inToGPVAlue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' The query filter of the to layer is kept and later limits which to-features are
            ' updated.
            m_gpUtilities.DecodeFeatureLayer(inToGPVAlue, fcInToFeatures, inToQueryFilter)


            Dim fcIntersectFeatures As IFeatureClass
            gpParam = paramvalues.Element(3)
            Dim inIntersectGPValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            m_gpUtilities.DecodeFeatureLayer(inIntersectGPValue, fcIntersectFeatures, Nothing)

            ' The configuration is loaded again here, so the layer entries below reflect the
            ' document as it is at run time.
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
            m_apProgMgr = New ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            ''new apLayer, apLayer already updated
            Dim sLayerName As String
            Dim apInFromLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", sLayerName)
            Dim apInToLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", sLayerName)
            Dim apIntersectLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", sLayerName)

            Dim tablePath As String
            Dim fcName As String
            ' Records each input's workspace path and name under its tag and saves the document,
            ' so the next ParameterInfo call defaults to the layers used in this run.
            ApConfigGP.GetInputDataPathAndNameFromGPValue(inFromGPValue, tablePath, fcName)
            ApConfigGP.UpdateApLayer(m_apProgMgr, apInFromLayer, fcName, fcName, tablePath, "")
            ApConfigGP.UpdateApLayerNode(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", fcName, fcName, tablePath, "")

            ApConfigGP.GetInputDataPathAndNameFromGPValue(inToGPVAlue, tablePath, fcName)
            ApConfigGP.UpdateApLayer(m_apProgMgr, apInToLayer, fcName, fcName, tablePath, "")
            ApConfigGP.UpdateApLayerNode(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", fcName, fcName, tablePath, "")

            ApConfigGP.GetInputDataPathAndNameFromGPValue(inIntersectGPValue, tablePath, fcName)
            ApConfigGP.UpdateApLayer(m_apProgMgr, apIntersectLayer, fcName, fcName, tablePath, "")
            ApConfigGP.UpdateApLayerNode(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", fcName, fcName, tablePath, "")

            'save apLayer to XML
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            ' HydroID is the key that links each feature class to the intersect polygons; its real
            ' field name may differ per layer, so it is resolved through the layer's tag.
            Dim apHydroIDField As ApField = apInFromLayer.Fields.GetApFieldByTagName("HydroID")
            Dim apHydroIDFieldTo As ApField = apInToLayer.Fields.GetApFieldByTagName("HydroID")

            'create outfields
            Dim indexOutFromTransferValueField As Long
            Dim indexFrom As Long
            Dim indexTo As Long
            Dim indexOutHydroIDField As Long

            'make sure the transfer field exists
            indexOutFromTransferValueField = fcInToFeatures.FindField(inFromFieldGPValue.GetAsText)
            ' If the to class lacks the transfer field, a field of the same type as the from field
            ' is added to it. For example, a Double field POP on the from class gets a Double
            ' field POP on the to class.
            If indexOutFromTransferValueField < 0 Then
                Dim fieldZ As IField = fcInFromFeatures.Fields.Field(fcInFromFeatures.FindField(inFromFieldGPValue.GetAsText))
                Dim fieldEditZ As IFieldEdit = New Field
                fieldEditZ.Type = fieldZ.Type
                fieldEditZ.Name = inFromFieldGPValue.GetAsText
                message.AddMessage(inFromFieldGPValue.GetAsText)
                fcInToFeatures.AddField(fieldEditZ)
            End If
            ' Looked up again because the field may have just been added.
            indexOutFromTransferValueField = fcInToFeatures.FindField(inFromFieldGPValue.GetAsText)
            indexFrom = fcInFromFeatures.FindField(inFromFieldGPValue.GetAsText)
            ' This index is not used below; the joins use the HydroID field name instead.
            indexTo = fcInFromFeatures.FindField(apHydroIDField.Name)
            indexOutHydroIDField = fcInToFeatures.FindField(apHydroIDFieldTo.Name)

            'get transfer percentage field index
            Dim pctToFieldIndex As Long

            Dim apKeyFromField As ApField = apIntersectLayer.Fields.GetApFieldByTagName("KeyFrom")
            Dim apKeyToField As ApField = apIntersectLayer.Fields.GetApFieldByTagName("KeyTo")
            Dim apTransferPercentageField As ApField = apIntersectLayer.Fields.GetApFieldByTagName("PctTo")
            ' PctTo is the percentage of the from value that goes to the to-feature through that
            ' intersect piece.
            pctToFieldIndex = fcIntersectFeatures.FindField(apTransferPercentageField.Name)

            message.AddMessage("Transfering value...")

            ' All writes below happen inside this edit session, which is closed with False after
            ' success and True after an exception.
            m_gpUtilities.SetupEditSession(fcInToFeatures)

            ''now build the middle man
            Dim joinMessage As String
            ' The first join links intersect rows to from-features by KeyFrom = from HydroID; the
            ' second links them to to-features by KeyTo = to HydroID. The same message variable
            ' receives output from both calls.
            Dim intersectToFromRel As IRelationshipClass = JoinObjectClassesInMemory(fcIntersectFeatures, fcInFromFeatures, esriRelCardinality.esriRelCardinalityOneToMany, apKeyFromField.Name, apHydroIDField.Name, joinMessage)
            Dim intersectToTableRel As IRelationshipClass = JoinObjectClassesInMemory(fcIntersectFeatures, fcInToFeatures, esriRelCardinality.esriRelCardinalityOneToMany, apKeyToField.Name, apHydroIDFieldTo.Name, joinMessage)

            ' A non-recycling cursor returns a separate feature object on each call, so each
            ' feature can be edited and stored while the cursor moves on.
            outfeats = fcInToFeatures.Search(inToQueryFilter, False)
            Dim outFeat As IFeature = outfeats.NextFeature

            Dim infeats As ISet
            Dim infeat As IFeature, infeats2 As ISet
            Dim infeat2 As IFeature
            Dim infeat2Value As Object
            Dim infeat1Value As Object
            Dim weightedAverageValue As Double
            While Not outFeat Is Nothing
                ' Gets all intersect pieces whose KeyTo matches this to-feature.
                infeats2 = intersectToTableRel.GetObjectsRelatedToObject(outFeat)
                infeats2.Reset()
                infeat2 = infeats2.Next
                ' Reset for each to-feature. A to-feature with no pieces, or with only null
                ' values, is written as 0.
                weightedAverageValue = 0
                While Not infeat2 Is Nothing
                    infeat2Value = infeat2.Value(pctToFieldIndex)
                    ' Pieces with a null PctTo are skipped and contribute nothing.
                    If Not IsDBNull(infeat2Value) Then
                        infeats = intersectToFromRel.GetObjectsRelatedToObject(infeat2)
                        infeats.Reset()
                        ' Only the first related from-feature is used. If KeyFrom matches no
                        ' from-feature, the piece adds nothing.
                        infeat = infeats.Next()
                        If Not infeat Is Nothing Then
                            infeat1Value = infeat.Value(indexFrom)
                            If Not IsDBNull(infeat1Value) Then
                                ' Each piece adds its share of the from value. Example: pieces
                                ' with PctTo 60 and 40 over from values 10 and 20 give 0.6×10 +
                                ' 0.4×20 = 14. The sum is not divided by the total percentage, so
                                ' percentages adding to 50 halve the result.
                                weightedAverageValue = weightedAverageValue + (infeat2Value / 100) * infeat1Value
                            End If
                        End If
                    End If
                    infeat2 = infeats2.Next()
                End While
                ' Overwrites any existing value in the transfer field, including for to-features
                ' with no pieces.
                outFeat.Value(indexOutFromTransferValueField) = weightedAverageValue
                outFeat.Store()
                outFeat = outfeats.NextFeature
            End While
            ' Called only after every to-feature has been stored.
            m_gpUtilities.CleanupEditSession(False)

            Exit Sub
        Catch ex As Exception
            ' Errors are reported as messages instead of thrown, and the edit session is closed
            ' with True.
            message.AddError(2, ex.ToString)
            m_gpUtilities.CleanupEditSession(True)
            Exit Sub
        Finally
            ' Releases the cursor on every path, including the early exits inside the Try.
            If Not outfeats Is Nothing Then Marshal.ReleaseComObject(outfeats)
        End Try

    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            ' The factory returns the name object for the "WeightedAverage" function, which must
            ' match Name.
            Dim gpFuncFact As IGPFunctionFactory = New AHGPFunctionFactory
            Dim gpFunctionName As IName = CType(gpFuncFact.GetFunctionName("WeightedAverage"), IName)
            Return gpFunctionName
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' Returning Nothing leaves parameter drawing to the default renderer.
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' HelpContext points to a topic in this help file.
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' The tool reports itself as licensed without checking anything.
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            ' The metadata file is returned by name only.
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing makes the framework use its standard tool dialog.
            DialogCLSID = Nothing
        End Get
    End Property
#End Region


End Class
