' Intersects two polygon feature classes and, for each output polygon, records the key of each
' source polygon and what percentage of that source's area the piece covers. ParameterInfo builds
' four parameters from layer definitions in a project configuration document, and it creates
' m_gpUtilities and loads the configuration fields that Validate and Execute use afterwards.
' Validate and Execute both refill an input from the configuration when its first validation
' reports an error. Execute records the chosen paths back into the configuration and runs the
' Intersect_analysis, DeleteField_management and AssignHydroID_archydro tools. It then joins both
' sources to the result, writes keys and percentages inside an edit session, and saves the
' configuration node to file.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9


''' <summary>
''' The three GUIDs and the ProgId register the class for COM, which is how the geoprocessing
''' framework creates the tool.
''' </summary>
<ComClass("435bb7fd-8385-4f30-a97a-bb94be1140b0", "fa6dba2f-c054-46c2-ae98-17efabe4b777", "e8cb1a0a-b10a-4977-88c2-4838ac070dcc"), System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHIntersect")> _
Public Class AHIntersect
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

#Region "Class Constructor"
    Sub New()
        ' One Geoprocessor per instance serves three uses: reading environment values, reading and
        ' setting the overwrite and add-to-map options, and running the system tools in Execute.
        m_geoProcessor = New Geoprocessor()
    End Sub
#End Region

#Region "UpdateParameters Code"

    'Implement a read-only Name that will be used to create a command (button) for this function in a toolbox.
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' The same "IntersectAreas" string is passed to the function factory in FullName, so
            ' both must stay equal.
            Name = "IntersectAreas"
        End Get
    End Property

    'Implement a read-only DisplayName that will be used to create a command (button) for this function in a toolbox.
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Intersect Areas"
        End Get
    End Property

    'Create and implement the Function Arguments here 
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            'Validate
            'Define in this order for the UI to show
            '   0   IntersectFrom       in_from_features		    IFeatureClasName, FeatureLayer
            '   1	IntersectTo	        in_to_features              IFeatureClassName, FeatureLayer, RasterLayer
            '   2	IntersectPoly       out_intersect_features      IFeatureClassName, FeaturelayerName, Raster
            '   3	JoinAttributesID    join_attributes             ONLY_FID                   optional

            Try
                ' Validate and Execute use m_gpUtilities without creating it, so this property
                ' must be read before either of them runs.
                m_gpUtilities = New GPUtilities()

                ' The "ahdocument" and "ahprojectname" environment values choose the configuration
                ' document and project; the name returned by CheckAndCreateAHD replaces the raw
                ' value. LoadXml returns the node name that every later GetApLayer lookup needs.
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApProgWorkMgr()
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)


                'Parameters
                Dim parameters As IArray = New ArrayClass()
                Dim nodeName As String
                Dim apLayer As ApLayer
                Dim param As IGPParameterEdit


                ' Each parameter is built from the configured layer with the matching tag. Only
                ' the output parameter receives nodeName as its first argument; the two inputs
                ' pass an empty string.
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", nodeName)
                param = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_from_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(param)

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", nodeName)
                param = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_to_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(param)

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", nodeName)
                Dim paramOut As IGPParameterEdit
                paramOut = ApConfigGP.GetGPParameterFromApLayer(nodeName, apLayer, "out_intersect_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(paramOut)

                ' The three allowed values form a string domain for the optional fourth parameter,
                ' with "ONLY_FID" as its default. Execute passes the chosen text unchanged as the
                ' third argument of Intersect_analysis.
                Dim DEMFillCostDomain As IGPDomain
                Dim aHVals(2) As String
                aHVals(0) = "NO_FID"
                aHVals(1) = "ONLY_FID"
                aHVals(2) = "ALL"

                DEMFillCostDomain = ApConfigGP.ReturnStringDomain(aHVals)
                param = ApConfigGP.GetGPParameterStringDomain(DEMFillCostDomain, "ONLY_FID", "join_attributes", "Join Attributes", _
                                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameters.Add(param)

                ParameterInfo = parameters
            Catch ex As Exception
                ' Any failure while reading the configuration yields Nothing instead of an
                ' exception reaching the framework.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property

    'Implement the Validate method which gets fired after a user fills in the parameters, 
    'but before execute is called.
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Try
            ' The parameter array is built once and cached, because every read of ParameterInfo
            ' reloads the configuration document.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            ' The returned messages are indexed by parameter position, so GetMessage(0) and
            ' GetMessage(1) describe in_from_features and in_to_features.
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Dim bUpdateValue As Boolean
            Dim msg As IGPMessage
            Dim gpval As IGPValue
            Dim apLayer As ApLayer
            Dim nodeName As String

            'Gathering data from config file
            msg = msgs.GetMessage(0)
            ' When the first input fails validation, for example because it is empty, its value is
            ' replaced with one built from the configured IntersectFrom layer, so the dialog is
            ' prefilled from the project.
            If msg.IsError Then
                Dim param As IGPParameter = paramvalues.Element(0)
                gpval = m_gpUtilities.UnpackGPValue(param)

                'Code to build up output and parameters
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", nodeName)
                gpval = ApConfigGP.GPValueFromApLayer(nodeName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, param)
                bUpdateValue = True
            End If

            'Gathering data from config file
            msg = msgs.GetMessage(1)
            ' Same substitution for the second input, using the IntersectTo layer.
            If msg.IsError Then
                Dim param As IGPParameter = paramvalues.Element(1)
                gpval = m_gpUtilities.UnpackGPValue(param)

                'Code to build up output and parameters
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", nodeName)
                gpval = ApConfigGP.GPValueFromApLayer(nodeName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, param)
                bUpdateValue = True
            End If

            ' Validation runs a second time only when a value was substituted, so the returned
            ' messages describe the new values rather than the stale errors.
            If bUpdateValue Then msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Output properties are derived from the first input only when no message reaches
            ' error severity and that input has a value; the adjusted output value is packed back
            ' into parameter 2.
            If msgs.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim param As IGPParameter = paramvalues.Element(0)
                Dim inputFC As IGPValue = m_gpUtilities.UnpackGPValue(param)
                If Not inputFC.IsEmpty Then
                    Dim outParam As IGPParameter = paramvalues.Element(2)
                    Dim outputFC As IGPValue = m_gpUtilities.UnpackGPValue(outParam)
                    ApConfigGP.UpdateOutputProperties(envMgr, inputFC, outputFC)
                    m_gpUtilities.PackGPValue(outputFC, outParam)
                End If
            End If

            Return msgs
        Catch ex As Exception
            ' Any exception during validation is reported as a single error message with code 2
            ' instead of being thrown.
            Dim errMsgs As IGPMessages = New GPMessages()
            errMsgs.AddError(2, ex.Message)
            Validate = errMsgs
        End Try
    End Function

#End Region

#Region "Execute code"

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim msgs As IGPMessages
        Dim bDone As Boolean
        ' The add-to-map setting is captured before the Try block so that the Finally block can
        ' restore it even if a failure happens early.
        Dim addToMap As Boolean = m_geoProcessor.AddOutputsToMap

        Try
            Dim param As IGPParameter
            Dim nodeName As String

            ' Execute validates without updating values. Until the reset below, bDone means only
            ' that a value was substituted and a revalidation is needed.
            msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then bDone = True

            Dim msg As IGPMessage = msgs.GetMessage(0)
            ' Fills an invalid input from the configuration in the same way as Validate does.
            If msg.IsError Then
                param = paramvalues.Element(0)
                Dim gpval As IGPValue = m_gpUtilities.UnpackGPValue(param)
                Dim apLayer As ApLayer


                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", nodeName)
                Dim gpvalNew As IGPValue = ApConfigGP.GPValueFromApLayer(nodeName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpvalNew, param)
                bDone = True
            End If

            msg = msgs.GetMessage(1)
            If msg.IsError Then
                param = paramvalues.Element(1)
                Dim gpval As IGPValue = m_gpUtilities.UnpackGPValue(param)
                Dim apLayer As ApLayer

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", nodeName)
                Dim gpvalNew As IGPValue = ApConfigGP.GPValueFromApLayer(nodeName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpvalNew, param)
                bDone = True
            End If

            If bDone Then msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' From here on bDone means that Execute must stop. All three checks below run before
            ' returning, so every failing parameter gets its own message.
            bDone = False

            'Check Messages for basic validation
            msg = msgs.GetMessage(0)
            If msg.IsError Then
                message.AddError(2, "in_from_features not defined properly.")
                bDone = True
            End If
            msg = msgs.GetMessage(1)
            If msg.IsError Then
                message.AddError(2, "in_to_features not defined properly.")
                bDone = True
            End If
            msg = msgs.GetMessage(2)
            If msg.IsError Then
                message.AddError(2, "out_intersect_features not defined properly.")
                bDone = True
            End If
            If bDone Then Return

            'Gather inputs and outputs
            Dim depGPVal As IGPValue
            Dim intersectFromGPVal, intersectToGPVal As IGPValue
            Dim outGPVal As IGPValue
            Dim outParam As IGPParameter
            Dim fcFrom, fcTo, fcOut As IFeatureClass
            Dim errMsg As String = Nothing


            '________________
            param = paramvalues.Element(0)
            intersectFromGPVal = m_gpUtilities.UnpackGPValue(param)
            ' DecodeFeatureLayer extracts the feature class behind the parameter value; fcFrom and
            ' fcTo are used later for field checks, the area queries and the joins.
            Call m_gpUtilities.DecodeFeatureLayer(intersectFromGPVal, fcFrom, Nothing)

            param = paramvalues.Element(1)
            intersectToGPVal = m_gpUtilities.UnpackGPValue(param)
            Call m_gpUtilities.DecodeFeatureLayer(intersectToGPVal, fcTo, Nothing)

            outParam = paramvalues.Element(2)
            outGPVal = m_gpUtilities.UnpackGPValue(outParam)

            param = paramvalues.Element(3)
            ' The text of parameter 3 is passed directly to Intersect_analysis as its join option.
            depGPVal = m_gpUtilities.UnpackGPValue(param)

            'Look to the outputs location for the geodatbase to work with
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
            m_apProgMgr = New ApProgWorkMgr()
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            'Get Fields
            Dim targetFeatureName As String
            Dim targetFeatureLocation As String
            ' vectorLocation comes from the configuration. It is used for all three layer lookups
            ' and is also passed when the output path is resolved.
            Dim vectorLocation As String = m_apProgMgr.GetVectorLocation(m_configNodeName, m_ahProjName)
            Dim apLayerFrom As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", vectorLocation)
            Dim apLayerTo As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", vectorLocation)
            Dim apLayerOut As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", vectorLocation)

            'Update ApLayer
            Call ApConfigGP.GetInputDataPathAndNameFromGPValue(intersectFromGPVal, targetFeatureLocation, targetFeatureName)
            Call ApConfigGP.UpdateApLayer(m_apProgMgr, apLayerFrom, targetFeatureName, targetFeatureName, targetFeatureLocation, "")
            Call ApConfigGP.UpdateApLayerNode(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", targetFeatureName, targetFeatureName, targetFeatureLocation, "")

            Call ApConfigGP.GetInputDataPathAndNameFromGPValue(intersectToGPVal, targetFeatureLocation, targetFeatureName)
            Call ApConfigGP.UpdateApLayer(m_apProgMgr, apLayerTo, targetFeatureName, targetFeatureName, targetFeatureLocation, "")
            Call ApConfigGP.UpdateApLayerNode(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", targetFeatureName, targetFeatureName, targetFeatureLocation, "")

            ' The output path is resolved with GetOutputDataPathAndNameFromGPValue and receives
            ' vectorLocation as an extra argument, unlike the two inputs.
            Call ApConfigGP.GetOutputDataPathAndNameFromGPValue(outGPVal, targetFeatureLocation, targetFeatureName, vectorLocation)
            Call ApConfigGP.UpdateApLayer(m_apProgMgr, apLayerOut, targetFeatureName, targetFeatureName, targetFeatureLocation, "")
            Call ApConfigGP.UpdateApLayerNode(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", targetFeatureName, targetFeatureName, targetFeatureLocation, "")


            'Check for fields that are needed exist.

            Dim fieldFrom As ApField = apLayerFrom.Fields.GetApFieldByTagName("HydroID")
            Dim fieldTo As ApField = apLayerTo.Fields.GetApFieldByTagName("HydroID")
            ' FindField returns -1 for a missing field. Both layers are checked before returning,
            ' so both problems can be reported in one run.
            If fcFrom.FindField(fieldFrom.Name) < 0 Then
                message.AddError(2, fieldFrom.Name & " field missing in layer " & apLayerFrom.Name)
                bDone = True
            End If

            If fcTo.FindField(fieldTo.Name) < 0 Then
                message.AddError(2, fieldTo.Name & " field missing in layer " & apLayerTo.Name)
                bDone = True
            End If

            If bDone Then Return

            'Check for Nulls
            Dim queryFilter As IQueryFilter = New QueryFilter()

            ' Any feature with a null key stops the tool, because these keys are copied into
            ' KeyFrom and KeyTo for every output feature.
            queryFilter.WhereClause = fieldFrom.Name & " Is Null"

            If fcFrom.FeatureCount(queryFilter) > 0 Then
                message.AddError(2, "Null value found for HydroID in " & apLayerFrom.Name)
                Return
            End If

            queryFilter = New QueryFilter()
            queryFilter.WhereClause = fieldTo.Name & " Is Null"
            If fcTo.FeatureCount(queryFilter) > 0 Then
                message.AddError(2, "Null value found for HydroID in " & apLayerTo.Name)
                Return
            End If

            'If it exists then delete it
            Dim varg As IVariantArray

            Dim outputLocation As String = m_apProgMgr.GetVectorLocation(m_configNodeName, m_ahProjName)
            Call ApConfigGP.GetOutputDataPathAndNameFromGPValue(outGPVal, targetFeatureLocation, targetFeatureName, outputLocation)

            Dim overWriteState As Boolean = m_geoProcessor.OverwriteOutput
            ' An existing output is deleted only when overwrite is enabled; otherwise it is left
            ' for Intersect_analysis to deal with.
            If overWriteState = True Then
                If m_gpUtilities.Exists(outGPVal) Then
                    m_gpUtilities.Delete(outGPVal)
                End If
            End If


            ' This reads the same setting again, with the same value that was captured before the
            ' Try block.
            addToMap = m_geoProcessor.AddOutputsToMap
            ' Forces the output onto the map while the tool runs. The caller's setting is saved
            ' and put back at the end, also after an error or a cancel.
            m_geoProcessor.AddOutputsToMap = True

            varg = New VarArray()
            ' Both inputs go in one multi-value string separated by " ; ". The output path is
            ' TargetLocation & "\" & Name, from the ApLayer updated above; a location L and name N
            ' give "L\N".
            varg.Add(intersectFromGPVal.GetAsText & " ; " & intersectToGPVal.GetAsText)
            varg.Add(apLayerOut.TargetLocation & "\" & apLayerOut.Name)
            varg.Add(depGPVal.GetAsText)
            m_geoProcessor.Execute("Intersect_analysis", varg, trackcancel)

            ' fcOut is opened once here and stays valid for the field deletion and the HydroID
            ' assignment, which change the same dataset.
            fcOut = m_gpUtilities.OpenDatasetFromLocation(apLayerOut.TargetLocation & "\" & apLayerOut.Name)

            ' Intersect adds a suffix to duplicate field names, so when both inputs carry HydroID
            ' the second copy appears as HydroID_1. It is dropped only if FindField finds it.
            If fcOut.FindField("HydroID_1") <> -1 Then
                varg = New VarArray()
                varg.Add(apLayerOut.TargetLocation & "\" & apLayerOut.Name)
                varg.Add("HydroID_1")
                m_geoProcessor.Execute("DeleteField_management", varg, trackcancel)
            End If

            varg = New VarArray()
            varg.Add(apLayerOut.TargetLocation & "\" & apLayerOut.Name)
            varg.Add("True")
            ' Runs the AssignHydroID_archydro tool on the new output path, with "True" as its
            ' second argument.
            m_geoProcessor.Execute("AssignHydroID_archydro", varg, trackcancel)

            'Updating Fields
            apLayerOut = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", outputLocation)
            ApConfigGP.AddFieldGP(apLayerOut, "KeyFrom", errMsg)
            ApConfigGP.AddFieldGP(apLayerOut, "KeyTo", errMsg)
            ApConfigGP.AddFieldGP(apLayerOut, "PctFrom", errMsg)
            ApConfigGP.AddFieldGP(apLayerOut, "PctTo", errMsg)


            'Join Tables and start edit op
            Dim lyrIntersect As IFeatureLayer = New FeatureLayer()
            lyrIntersect.FeatureClass = fcOut

            ' The join columns "FID_" plus each source's alias name are the columns Intersect
            ' writes for the ONLY_FID and ALL join options; they are matched to each source's OID
            ' field.
            Call GDBHelper.JoinTableToLayer(lyrIntersect, fcFrom, "FID_" & fcFrom.AliasName, fcFrom.OIDFieldName, errMsg)
            Call GDBHelper.JoinTableToLayer(lyrIntersect, fcTo, "FID_" & fcTo.AliasName, fcTo.OIDFieldName, errMsg)

            ' All key and percentage writes below happen inside this edit session on the output.
            m_gpUtilities.SetupEditSession(fcOut)

            'Assign Links
            Dim fromOID As Long = fcFrom.FindField(fieldFrom.Name)
            Dim toOID As Long = fcTo.FindField(fieldTo.Name)

            Dim fieldPctFrom As ApField = apLayerOut.Fields.GetApFieldByTagName("PctFrom")
            Dim fieldPctTo As ApField = apLayerOut.Fields.GetApFieldByTagName("PctTo")
            Dim PctFromOID As Long = fcOut.FindField(fieldPctFrom.Name)
            Dim PctToOID As Long = fcOut.FindField(fieldPctTo.Name)
            Dim fieldKeyFrom As ApField = apLayerOut.Fields.GetApFieldByTagName("KeyFrom")
            Dim fieldKeyTo As ApField = apLayerOut.Fields.GetApFieldByTagName("KeyTo")
            Dim KeyFromOID As Long = fcOut.FindField(fieldKeyFrom.Name)
            Dim KeyToOID As Long = fcOut.FindField(fieldKeyTo.Name)

            ' The area fields are the geodatabase-maintained shape areas. fromAreaOID, toAreaOID
            ' and outAreaOID hold their positions in each class.
            Dim fromAreaOID As Long = fcFrom.FindField(fcFrom.AreaField.Name)
            Dim toAreaOID As Long = fcTo.FindField(fcTo.AreaField.Name)
            Dim outAreaOID As Long = fcOut.FindField(fcOut.AreaField.Name)

            message.AddMessage("Computing area percentage...")

            Dim Olddataset As IDataset = fcFrom
            Dim ToDataset As IDataset = fcTo
            Dim outDataset As IDataset = fcOut

            ' The joined layer's display table qualifies each column as "<BrowseName>.<field>",
            ' which is how the lookups in the loop find the source areas and keys.
            Dim displayTable As IDisplayTable = lyrIntersect
            Dim pTable As ITable
            pTable = displayTable.DisplayTable

            Dim pRowCursor As ICursor
            ' A Nothing filter returns every row of the joined table.
            pRowCursor = pTable.Search(Nothing, False)

            Dim pRow As IRow
            pRow = pRowCursor.NextRow()

            Dim pfeature As IFeature
            Dim fromArea As Double
            Dim toArea As Double
            Dim outArea As Double

            Dim j As Long = 0
            Do Until pRow Is Nothing

                ' On cancel, the edit session is closed with True and the cursor released before
                ' returning; the Finally block still restores the add-to-map setting.
                If Not trackcancel.Continue Then
                    errMsg = "Operation cancelled by the user!"
                    message.AddError(2, errMsg)
                    m_gpUtilities.CleanupEditSession(True)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pRowCursor)
                    Return
                End If

                ' The join's base table is fcOut, so the row OID is also the OID of the output
                ' feature being updated.
                pfeature = fcOut.GetFeature(pRow.OID)
                fromArea = pRow.Value(pTable.FindField(Olddataset.BrowseName & "." & fcFrom.AreaField.Name))
                outArea = pRow.Value(pTable.FindField(outDataset.BrowseName & "." & fcOut.AreaField.Name))
                pfeature.Value(KeyFromOID) = pRow.Value(pTable.FindField(Olddataset.BrowseName & "." & fieldFrom.Name))
                ' Area share of the source polygon, as a percent: an output piece of area 25 cut
                ' from a From polygon of area 200 gives 25 / 200 * 100 = 12.5.
                pfeature.Value(PctFromOID) = outArea / fromArea * 100
                pfeature.Store()

                toArea = pRow.Value(pTable.FindField(ToDataset.BrowseName & "." & fcTo.AreaField.Name))
                pfeature.Value(KeyToOID) = pRow.Value(pTable.FindField(ToDataset.BrowseName & "." & fieldTo.Name))
                ' Same calculation against the To polygon: the piece of area 25 inside a To
                ' polygon of area 50 gets PctTo = 50.
                pfeature.Value(PctToOID) = outArea / toArea * 100
                pfeature.Store()

                j = j + 1
                ' Every 1000 rows the edit session is closed with False, garbage collection is
                ' forced, and a new session is opened. For 2500 rows this happens after rows 1000
                ' and 2000, and the final call after the loop handles the last 500.
                If j = 1000 Then
                    m_gpUtilities.CleanupEditSession(False)
                    System.GC.Collect()  ' Garbage Collect
                    System.GC.WaitForPendingFinalizers()
                    m_gpUtilities.SetupEditSession(fcOut)
                    j = 0
                End If

                pRow = pRowCursor.NextRow()

            Loop


            ' Closes the session that holds the rows written since the last 1000-row boundary.
            m_gpUtilities.CleanupEditSession(False)

            m_geoProcessor.AddOutputsToMap = addToMap 'reset everything back
            ' Saving the configuration node keeps the layer names and locations recorded earlier
            ' for later runs and tools.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            ' The output parameter gets the path that was actually written, so the caller sees the
            ' real output location.
            outParam.Value.SetAsText(apLayerOut.TargetLocation & "\" & apLayerOut.Name)


        Catch ex As Exception
            ' The full exception text is reported, and the edit session is closed with True.
            message.AddError(2, ex.ToString)
            m_gpUtilities.CleanupEditSession(True)
        Finally
            m_geoProcessor.AddOutputsToMap = addToMap
        End Try


    End Sub

#End Region

#Region "Install Code"
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The function name comes from the toolbox factory, using the same name as the Name
            ' property.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory()
            FullName = factory.GetFunctionName("IntersectAreas")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Returning Nothing means no custom renderer for any parameter.
        GetRenderer = Nothing
    End Function

    'Sets the HelpContext property of the IGPFunction object
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Returns the number stored in m_helpContextID.
            HelpContext = m_helpContextID
        End Get
    End Property

    'Set the help file location for tool or leave empty to default to tool help
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    'Used to set tool as licensed or unlicensed
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Returns True unconditionally, so the tool is never reported as unlicensed.
        IsLicensed = True
    End Function

    'Set the Metadata XML file name
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property


    'The Class' CLSID.
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing means the framework's standard parameter dialog is used.
            DialogCLSID = Nothing
        End Get
    End Property

#End Region

#Region "private declarations"
    ''' <summary>
    ''' Metadata file name returned by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "IntersectAreas_archydro.xml"
    Private m_helpContextID As Long = 60050005
    ''' <summary>
    ''' Cached parameter array, filled on the first Validate call and reused by Execute.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Created in ParameterInfo and used for validation, packing values, opening datasets and the
    ''' edit sessions.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Document name, project name and loaded node name, set in ParameterInfo and set again at the
    ''' start of Execute.
    ''' </summary>
    Private m_ahdName, m_ahProjName, m_configNodeName As String
    Private m_geoProcessor As Geoprocessor
#End Region


End Class
