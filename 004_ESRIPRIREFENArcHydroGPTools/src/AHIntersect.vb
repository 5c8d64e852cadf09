' Defines a geoprocessing tool that intersects two feature layers into an output feature class.
' For each output piece it records the HydroID of the source feature in each input and what
' percent of that feature's area the piece covers. ParameterInfo builds the four parameters and
' sets up m_gpUtilities and the project manager. Validate caches those parameters and, when asked,
' lets UpdateParameters derive the output's properties. Execute depends on that shared state, so
' Validate or ParameterInfo must run first. Execute then runs Intersect, assigns HydroIDs, joins
' both inputs back by their FID_ columns and fills the key and percent fields row by row inside
' edit sessions.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro
Imports System.Reflection
Imports System.Runtime.InteropServices


''' <summary>
''' COM-visible with a fixed GUID so the geoprocessing framework can create the tool by class id;
''' ClassInterfaceType.None exposes only the implemented IGPFunction2 interface.
''' </summary>
<Guid("435bb7fd-8385-4f30-a97a-bb94be1140b0"), _
ClassInterface(ClassInterfaceType.None), _
ComVisible(True)> _
Public Class AHIntersect
    Implements IGPFunction2
    ''' <summary>
    ''' Matches the Guid attribute on the class, so the two must be changed together.
    ''' </summary>
    Public Const ClassId As String = "435bb7fd-8385-4f30-a97a-bb94be1140b0"
    Public Const InterfaceId As String = "fa6dba2f-c054-46c2-ae98-17efabe4b777"
    Public Const EventsId As String = "e8cb1a0a-b10a-4977-88c2-4838ac070dcc"
    'metadata file name
    Private m_metaDataFile As String = "IntersectAreas_archydro.xml"
    'Help info
    Private m_helpContextID As Long = 60050005
    'GP utility object
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Starts as the parameter definitions from ParameterInfo, via Validate. UpdateParameters later
    ''' replaces it with the caller's current values, and Execute passes whichever it holds to
    ''' InternalValidate.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Created once per tool instance; Execute runs Intersect_analysis, DeleteField_management and
    ''' AssignHydroID_archydro through it.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor
    Public Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub
    Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must equal the name FullName asks the function factory for.
            Return "IntersectAreas"
        End Get
    End Property
    Public ReadOnly Property DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Intersect Areas"
        End Get
    End Property
    'ApProgworkMgr associated with ArcMap
    Private m_apProgMgr As ApProgworkMgr
    'Config File: name and path
    Private m_ahdName As String
    'Config File: AH project name
    Private m_ahProjName As String
    'Config File: node i.e. <Project Name="Gage_Spatial_Features">
    Private m_configNodeName As String

    'indexes of parameters
    Private m_attributeIndex As Integer
    ''' <summary>
    ''' Set by ParameterInfo to 0 (from), 1 (to), 2 (output) and 3 (join attributes). Execute reads
    ''' parameters and validation messages by those literal positions, so reordering the parameters
    ''' means updating Execute too.
    ''' </summary>
    Private m_fromFeatureIndex As Integer
    Private m_toFeatureIndex As Integer
    Private m_intersectFeatureIndex As Integer
    Public ReadOnly Property ParameterInfo As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Created lazily here only; Validate, Execute and UpdateParameters all call
                ' m_gpUtilities without checking, so this getter must have run first.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
                ' Looks for a project manager already attached to the open map. m_configNodeName
                ' holds whatever an earlier call left, which is Nothing on the first call.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Without a map manager, a new one loads ArcHydroTools.xml from the application
                ' path and its returned node name is kept. With one, the project name comes from
                ' the current map's element name, and m_ahProjName is left unchanged in the other
                ' branch.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim pParameters As IArray = New Array
                Dim pFromParam As IGPParameterEdit3 = New GPParameter
                Dim pToParam As IGPParameterEdit3
                Dim pAttrParam As IGPParameterEdit3
                Dim pIntersectParam As IGPParameterEdit3 = New GPParameter
                Dim pApLayer As ApLayer
                Dim strGPValue As String
                'param 1
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", strGPValue, True, ApLayer.ApLayerType.ApLayerTypeAll, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                ' The two inputs are built with an empty initial value, whereas the output below
                ' is given strGPValue as it stands after its own GetApLayer lookup.
                pFromParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_from_features", _
                                                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                    esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameters.Add(pFromParam)
                m_fromFeatureIndex = 0
                'param 2
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", strGPValue, True, ApLayer.ApLayerType.ApLayerTypeAll, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                pToParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_to_features", _
                                                            esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameters.Add(pToParam)
                m_toFeatureIndex = 1
                'output
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", strGPValue, True, ApLayer.ApLayerType.ApLayerTypeAll, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                pIntersectParam = ApConfigGP.GetGPParameterFromApLayer(strGPValue, pApLayer, "out_intersect_features", _
                                                        esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                        esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameters.Add(pIntersectParam)
                m_intersectFeatureIndex = 2
                'param 3
                Dim pInLayerStringDomain As String() = {"NO_FID", "ONLY_FID", "ALL"}

                pAttrParam = ApConfigGP.GetGPParameterStringDomain( _
                                                ApConfigGP.ReturnStringDomain(pInLayerStringDomain), _
                                                pInLayerStringDomain(1), "join_attributes", _
                                                "Join Attributes", _
                                                esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                esriGPParameterType.esriGPParameterTypeOptional)
                pParameters.Add(pAttrParam)
                m_attributeIndex = 3
                ' On an exception the error is only logged and the getter falls through, so it
                ' yields Nothing.
                Return pParameters
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs after every call, success or failure, forcing a full collection and waiting
                ' for finalizers so the COM objects created here are released promptly.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Checks the caller's values against the cached parameter definitions. Any exception becomes a
    ''' single error message instead of propagating to the framework.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                          ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' The definitions are built once per instance and reused on later validations.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' UpdateParameters runs before InternalValidate so the output's derived properties are
            ' in place when it is checked.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim pMessage As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pMessage)
            Return pMessage
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' A fresh message set carrying one error of code 2 with the exception text.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Steps run in a fixed order, and any failure before the Intersect call returns with errors
    ''' added to message and nothing written. The order is: validate and repair the inputs, resolve
    ''' the configured layers, check HydroIDs for nulls, intersect, clean up and key the output,
    ''' then compute the percentages.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            ' Validation messages are read by index below, message N belonging to parameter N.
            Dim pMessage As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bError As Boolean
            If pMessage.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bError = True
            End If
            ' Repeats the project-manager lookup from ParameterInfo, so Execute resolves layers
            ' against the map state at run time rather than at validation time.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            '*****************************************************************************************************
            'if any project name has changed, update earlier value
            'Since the error was generated only due to string name not matching.
            'Entire Validation of strings has to be done again
            '*****************************************************************************************************
            Dim pGPParam As IGPParameter
            Dim pApLayer As ApLayer
            Dim strGPValue As String
            ' If the from input failed validation, it is replaced with the layer configured under
            ' the IntersectFrom tag, packed back into the parameter and flagged for revalidation.
            If pMessage.GetMessage(0).IsError Then
                pGPParam = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(pGPParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", strGPValue, True, ApLayer.ApLayerType.ApLayerTypeAll, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                Dim newGPValue As IGPValue = ApConfigGP.GPValueFromApLayer(strGPValue, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(newGPValue, pGPParam)
                'new value is packed. Now it needs validation again
                bError = True
            End If
            If pMessage.GetMessage(1).IsError Then
                pGPParam = paramvalues.Element(1)
                m_gpUtilities.UnpackGPValue(pGPParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", strGPValue, True, ApLayer.ApLayerType.ApLayerTypeAll, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                Dim newGPValue As IGPValue = ApConfigGP.GPValueFromApLayer(strGPValue, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(newGPValue, pGPParam)
                'new value is packed. Now it needs validation again
                bError = True
            End If
            ' Revalidates only when an earlier error was seen or a parameter was repacked, so the
            ' checks below see the repaired values.
            If bError Then
                pMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            '******************************************************************************************************
            'end - validation
            '******************************************************************************************************
            bError = False
            If pMessage.GetMessage(0).IsError Then
                message.AddError(2, "in_from_features not defined properly.")
                bError = True
            End If
            If pMessage.GetMessage(1).IsError Then

                message.AddError(2, "in_to_features not defined properly.")
                bError = True
            End If
            If pMessage.GetMessage(2).IsError Then
                message.AddError(2, "out_intersect_features not defined properly.")
                bError = True
            End If
            If bError Then Return


            Dim param As IGPParameter = paramvalues.Element(0)
            Dim gpFrom As IGPValue = m_gpUtilities.UnpackGPValue(param)
            Dim fFromFeatureClass As IFeatureClass
            ' DecodeFeatureLayer fills fFromFeatureClass; the HydroID null check and the joins
            ' below use these decoded classes.
            m_gpUtilities.DecodeFeatureLayer(gpFrom, fFromFeatureClass, Nothing)
            param = paramvalues.Element(1)
            Dim gpTo As IGPValue = m_gpUtilities.UnpackGPValue(param)
            Dim fToFeatureClass As IFeatureClass
            m_gpUtilities.DecodeFeatureLayer(gpTo, fToFeatureClass, Nothing)
            Dim outIntersectGPParam As IGPParameter = paramvalues.Element(2)
            Dim gpIntersect As IGPValue = m_gpUtilities.UnpackGPValue(outIntersectGPParam)
            param = paramvalues.Element(3)
            Dim pAttr As IGPValue = m_gpUtilities.UnpackGPValue(param)
            ' The from input must be a dataset value, since the cast to IDEGeoDataset fails
            ' otherwise; its spatial reference is handed to the layer resolution below.
            Dim pSpatialRef As ISpatialReference = CType(gpFrom, IDEGeoDataset).SpatialReference
            ' Maps each layer tag to the user's GP value, so GetApLayersByGPValueCollection can
            ' bind every ApLayer definition built below to the dataset actually chosen.
            Dim pApcol As New Hashtable
            'updated the hashtable 
            Dim pApLayers As New ApLayers
            pApLayer = pApLayers.Create("IntersectFrom", True)
            With pApLayer.Fields
                Dim pField As ApField
                ' Both inputs need a HYDROID field; AddFieldIfNotExist permits it to be added when
                ' absent.
                pField = .Create("HYDROID", ApField.ApFieldMustExist.AddFieldIfNotExist)
                .Add(pField, pField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApcol.Add(pApLayer.TagName, gpFrom)
            'Create the IntersectTo Layer, add the layer to the collection
            pApLayer = pApLayers.Create("IntersectTo", True)
            With pApLayer.Fields
                Dim pField As ApField
                pField = .Create("HYDROID", ApField.ApFieldMustExist.AddFieldIfNotExist)
                .Add(pField, pField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApcol.Add(pApLayer.TagName, gpTo)

            'Create the intersect output Layer, add the layer to the collection
            pApLayer = pApLayers.Create("IntersectPoly", False, ApLayer.ApLayerType.ApLayerTypeEdit, ApLayer.ApLayerCreation.ApLayerCreationAlways)
            With pApLayer.Fields
                Dim pField As ApField
                pField = .Create("KEYFROM", ApField.ApFieldMustExist.FieldMustExist)
                .Add(pField, pField.TagName)
                pField = .Create("KEYTO", ApField.ApFieldMustExist.FieldMustExist)
                .Add(pField, pField.TagName)
                pField = .Create("PCTFROM", ApField.ApFieldMustExist.FieldMustExist)
                .Add(pField, pField.TagName)
                pField = .Create("PCTTO", ApField.ApFieldMustExist.FieldMustExist)
                .Add(pField, pField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApcol.Add(pApLayer.TagName, gpIntersect)

            Dim strMsg As String
            ' Any text left in strMsg means resolution failed, and the tool stops before touching
            ' data.
            Dim pResultApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
            pApLayers, pApcol, strMsg, pSpatialRef, "", False)
            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Return
            End If
            '******************************************************************************************************


            Dim pApLayerFrom As ApLayer = pResultApLayers.GetApLayerByTagName("IntersectFrom")
            ' The resolved layers must be feature layers, or this cast throws into the Catch.
            Dim pFromFC As IFeatureClass = CType(pApLayerFrom.pLayer, IFeatureLayer).FeatureClass
            Dim prjIDField As ApField = pApLayerFrom.Fields.GetApFieldByTagName("HYDROID")

            Dim pApLayerTo As ApLayer = pResultApLayers.GetApLayerByTagName("IntersectTo")
            Dim pToFC As IFeatureClass = CType(pApLayerTo.pLayer, IFeatureLayer).FeatureClass
            Dim pToIDField As ApField = pApLayerTo.Fields.GetApFieldByTagName("HYDROID")

            pApLayer = pResultApLayers.GetApLayerByTagName("IntersectPoly")
            Dim pOutputFC As IFeatureClass

            Dim pKeyfromField As ApField = pApLayer.Fields.GetApFieldByTagName("KEYFROM")
            Dim pKeyToField As ApField = pApLayer.Fields.GetApFieldByTagName("KEYTO")
            Dim pPctTo As ApField = pApLayer.Fields.GetApFieldByTagName("PCTTO")
            Dim pPctFrom As ApField = pApLayer.Fields.GetApFieldByTagName("PCTFROM")

            'check_Value
            Dim pQFilter As IQueryFilter = New QueryFilter
            ' The keys copied into the output come from HydroID, so a single null HydroID in
            ' either input aborts the run. The field name comes from the resolved layer, but the
            ' count is taken on the decoded class.
            pQFilter.WhereClause = prjIDField.Name & " Is Null"
            If fFromFeatureClass.FeatureCount(pQFilter) > 0 Then
                message.AddError(2, "Null value found for HydroID in " & pApLayerFrom.Name)
                Return
            End If

            pQFilter = New QueryFilter
            pQFilter.WhereClause = pToIDField.Name & " Is Null"
            If fToFeatureClass.FeatureCount(pQFilter) > 0 Then
                message.AddError(2, "Null value found for HydroID in " & pApLayerTo.Name)
                Return
            End If
            'Call the geoprocess
            Dim args As IVariantArray = New VarArray
            ' Intersect takes its inputs as one semicolon-separated list, followed by the output
            ' path and the chosen join-attributes keyword.
            args.Add(gpFrom.GetAsText() & " ; " & gpTo.GetAsText())
            args.Add(pApLayer.FullDataPathFC)
            args.Add(pAttr.GetAsText)
            m_geoProcessor.Execute("Intersect_analysis", args, trackcancel)
            pOutputFC = CType(m_gpUtilities.OpenDatasetFromLocation(pApLayer.FullDataPathFC), IFeatureClass)
            'Remove HydroID_1 field if required.
            If pOutputFC.FindField("HydroID_1") <> -1 Then
                args = New VarArray
                args.Add(pApLayer.FullDataPathFC)
                args.Add("HydroID_1")
                m_geoProcessor.Execute("DeleteField_management", args, trackcancel)
            End If
            args = New VarArray
            args.Add(pApLayer.FullDataPathFC)
            args.Add("True")
            m_geoProcessor.Execute("AssignHydroID_archydro", args, trackcancel)
            GDBHelper.AddFieldGP(pApLayer, "KEYFROM", strMsg)
            GDBHelper.AddFieldGP(pApLayer, "KEYTO", strMsg)
            GDBHelper.AddFieldGP(pApLayer, "PCTFROM", strMsg)
            GDBHelper.AddFieldGP(pApLayer, "PCTTO", strMsg)
            Dim pFlayer As New FeatureLayer
            pFlayer.FeatureClass = pOutputFC
            ' Field indexes are refreshed because the output's schema has just changed.
            pApLayer.Fields.UpdateFieldsIndex(pOutputFC)
            ' Joins each input to the in-memory layer on FID_<alias> = input OID. Intersect names
            ' these columns after the input, so the join finds them only when the alias matches
            ' that name.
            GDBHelper.JoinTableToLayer(pFlayer, CType(fFromFeatureClass, ITable), "FID_" & fFromFeatureClass.AliasName, fFromFeatureClass.OIDFieldName, strMsg)
            GDBHelper.JoinTableToLayer(pFlayer, CType(fToFeatureClass, ITable), "FID_" & fToFeatureClass.AliasName, fToFeatureClass.OIDFieldName, strMsg)
            m_gpUtilities.SetupEditSession(pOutputFC)
            Dim fromIDIndex As Long = fFromFeatureClass.FindField(prjIDField.Name)
            Dim toIDIndex As Long = fToFeatureClass.FindField(pToIDField.Name)
            Dim pctFromIndex As Long = pOutputFC.FindField(pPctFrom.Name)
            Dim pctToIndex As Long = pOutputFC.FindField(pPctTo.Name)
            Dim pKeyfromFieldtemp As ApField = pApLayer.Fields.GetApFieldByTagName("KEYFROM")
            Dim pKeyToFieldTemp As ApField = pApLayer.Fields.GetApFieldByTagName("KEYTO")
            Dim keyFromIndex As Long = pOutputFC.FindField(pKeyfromFieldtemp.Name)
            Dim keyToIndex As Long = pOutputFC.FindField(pKeyToFieldTemp.Name)

            ' Where a class has no area field, AreaField is Nothing and .Name throws, sending
            ' control to the Catch.
            Dim fromAreafield As Long = fFromFeatureClass.FindField(fFromFeatureClass.AreaField.Name)
            Dim toAreafield As Long = fToFeatureClass.FindField(fToFeatureClass.AreaField.Name)
            Dim OutAreafield As Long = pOutputFC.FindField(pOutputFC.AreaField.Name)

            If Not (message Is Nothing) Then
                message.AddMessage("Computing area percentage...")
            End If

            ' Joined columns are qualified as BrowseName.FieldName, so each dataset's BrowseName
            ' is needed to find them in the display table.
            Dim pDs1 As IDataset = fFromFeatureClass
            Dim pDs2 As IDataset = fToFeatureClass
            Dim pDsOut As IDataset = pOutputFC

            ' The display table is the output joined to both inputs, giving each row the intersect
            ' area and both source areas and HydroIDs.
            Dim pDT As IDisplayTable = pFlayer
            Dim pTable As ITable = pDT.DisplayTable
            Dim pCursor As ICursor = pTable.Search(Nothing, False)
            Dim pRow As IRow = pCursor.NextRow

            Dim areaFrom As Double, areaTo As Double, areaIntersect As Double
            Dim i As Int64

            While Not pRow Is Nothing
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue() Then
                        strMsg = "Operation cancelled by the user!"
                        ' A cancel closes the session with True, as the error path does, releases
                        ' the cursor and reports the cancellation as an error.
                        m_gpUtilities.CleanupEditSession(True)
                        Marshal.ReleaseComObject(pCursor)
                        message.AddError(2, strMsg)
                        Return 'Early exit because user cancelled 
                    End If
                End If
                ' The joined row keeps the output's OID, so it locates the matching output feature
                ' directly.
                Dim pOutFeature As IFeature = pOutputFC.GetFeature(pRow.OID)

                ' A row whose join found no match yields DBNull here, and converting that to
                ' Double throws into the Catch.
                areaFrom = pRow.Value(pTable.FindField(pDs1.BrowseName & "." & fFromFeatureClass.AreaField.Name))
                areaIntersect = pRow.Value(pTable.FindField(pDsOut.BrowseName & "." & pOutputFC.AreaField.Name))

                'Set Key for From FC in new fc.
                pOutFeature.Value(keyFromIndex) = pRow.Value(pTable.FindField(pDs1.BrowseName & "." & prjIDField.Name))
                ' Example: an intersect area of 25 inside a from-feature of area 200 gives (25 /
                ' 200) * 100 = 12.5. A zero source area gives Infinity or NaN, since / on Double
                ' does not throw.
                pOutFeature.Value(pctFromIndex) = (areaIntersect / areaFrom) * 100
                pOutFeature.Store()
                areaTo = pRow.Value(pTable.FindField(pDs2.BrowseName & "." & fToFeatureClass.AreaField.Name))
                'Set Key for To FC in new fc.
                pOutFeature.Value(keyToIndex) = pRow.Value(pTable.FindField(pDs2.BrowseName & "." & pToIDField.Name))
                pOutFeature.Value(pctToIndex) = (areaIntersect / areaTo) * 100
                pOutFeature.Store()

                i += 1
                ' Every 1000 rows the edit session is closed as at normal completion, memory is
                ' collected and a new session is opened, so pending edits never pile up for the
                ' whole table.
                If i = 1000 Then
                    m_gpUtilities.CleanupEditSession(False)
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    m_gpUtilities.SetupEditSession(pOutputFC)
                    i = 0
                End If
                pRow = pCursor.NextRow
            End While
            m_gpUtilities.CleanupEditSession(False)
            ' Writes the final output path back into the output parameter so the framework reports
            ' the dataset actually written.
            outIntersectGPParam.Value.SetAsText(pApLayer.FullDataPathFC)
        Catch ex As Exception
            ' The full exception text is reported and the session closed with True, even if the
            ' failure came before any session was opened.
            message.AddError(2, ex.ToString())
            m_gpUtilities.CleanupEditSession(True)
        End Try
    End Sub

    Public ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The factory resolves the tool by the same name the Name property returns.
            Dim pGPFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(pGPFunctionFactory.GetFunctionName("IntersectAreas"), IName)
        End Get
    End Property
    ''' <summary>
    ''' Nothing leaves the output layer with the framework's default rendering.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            ' The Long field is narrowed to the Integer the interface requires.
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    'Tool license - always OK
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'dialog is allowed.
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property DialogCLSID1 As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property
    Private ReadOnly Property DisplayName1 As String
        Get

        End Get
    End Property
    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub
    Private ReadOnly Property FullName1 As IName
        Get

        End Get
    End Property
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object

    End Function

    Private ReadOnly Property HelpContext1 As Integer
        Get

        End Get
    End Property
    Private ReadOnly Property HelpFile1 As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property MetadataFile1 As String
        Get

        End Get
    End Property
    Private ReadOnly Property Name1 As String
        Get

        End Get
    End Property
    Private ReadOnly Property ParameterInfo1 As IArray
        Get

        End Get
    End Property
    ''' <summary>
    ''' Leaves the messages from InternalValidate unchanged; an exception is logged, not reported.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            Dim boolerror As Boolean = Messages.IsError
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Stores the current values as m_parameters. When the from input holds a value, its properties
    ''' are carried onto the output parameter, which is repacked; an empty from input leaves the
    ''' output untouched, and the to input is never consulted.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            Dim fromParam As IGPParameter = paramvalues.Element(Me.m_fromFeatureIndex)
            Dim fromValue As IGPValue = m_gpUtilities.UnpackGPValue(fromParam)
            If Not fromValue.IsEmpty Then
                Dim param As IGPParameter = paramvalues.Element(Me.m_intersectFeatureIndex)
                Dim val As IGPValue = m_gpUtilities.UnpackGPValue(param)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, fromValue, val)
                m_gpUtilities.PackGPValue(val, param)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages


    End Function
End Class
