' Implements a geoprocessing tool that folds changed catchments and the vector features tied to
' them from a new geodatabase into a copy of an original one. ParameterInfo declares three
' workspace parameters (original, new, updated output) and also loads the ApProgworkMgr
' configuration whose node name every later configuration lookup uses. Because of this, Execute
' depends on m_apProgMgr and m_configNodeName having been set by an earlier ParameterInfo call,
' which Validate triggers through its lazy fill of m_parameters. Execute checks that the
' ORIGLAYERS and NEWLAYERS nodes exist, then copies the original workspace to the output path. It
' then calls UpdateVectorData, which deletes the features related to changed catchments in that
' copy and appends their replacements from the new workspace. UpdateVectorDataOld runs a
' comparable delete-then-copy pass with cursors, selections and an edit operation on map layers
' instead of geoprocessing tools.
#Region "Imports"
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.Geodatabase.esriWorkspaceType
Imports ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection
Imports ESRI.ArcGIS.Geoprocessing.esriGPParameterType
#End Region

#Region "Public Class Definitions"

Public Class AHUpdateVectorData
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "UpdateVectorData_archydro.xml"
    ''' <summary>
    ''' Held as Long but narrowed with CInt by HelpContext, so it must stay within Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60050010
    ''' <summary>
    ''' Created lazily in ParameterInfo. Validate (InternalValidate), Execute (UnpackGPValue) and
    ''' UpdateVectorData (OpenTableFromString) all call it without a null check, so ParameterInfo
    ''' must have run first on this instance.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Filled on the first Validate call from ParameterInfo and then reused, so later validations
    ''' compare against the same definitions rather than rebuilding them.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' Configuration manager, taken from the current map when one is attached there, otherwise
    ''' loaded from ArcHydroTools.xml in the application path. Execute and UpdateVectorData read
    ''' their ApLayers nodes through it.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Full path of the configuration XML; set only on the branch where no manager was found in the
    ''' map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when the configuration manager came from the map, from the name of the map element.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Used by Execute only for the initial Copy of the original workspace; UpdateVectorData
    ''' creates and configures its own GeoProcessor.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Passed to GetProgMgrInMap and replaced by the value LoadXml returns when the manager is
    ''' loaded from disk. Every GetFunctionParamNode call uses it to locate the UpdateVectorData
    ''' section.
    ''' </summary>
    Dim m_configNodeName As String
    ''' <summary>
    ''' These three indices record each parameter's position in the array ParameterInfo builds (0,
    ''' 1, 2 in the order added). Execute reads paramvalues by them, so they must change together
    ''' with the Add order.
    ''' </summary>
    Dim m_origworkspaceindex As Integer
    Dim m_newworkspaceindex As Integer
    Dim m_updatedworkspaceindex As Integer
    ''' <summary>
    ''' Not read by the methods here; UpdateVectorDataOld has a parameter of the same name that
    ''' hides this field inside that method.
    ''' </summary>
    Private cApLayers As ApLayers
    Dim i As Integer

#Region "IGPFunction2 Implementations"

    ''' <summary>
    ''' The string matches the name requested from AHGPFunctionFactory in FullName and the function
    ''' name used in every GetFunctionParamNode lookup, so changing it means changing all of them.
    ''' </summary>
    Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Name = "UpdateVectorData"
        End Get
    End Property

    Public ReadOnly Property DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = "Update Vector Data"
        End Get
    End Property

    ''' <summary>
    ''' Asks the toolbox function factory for this tool's name object.
    ''' </summary>
    Public ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim iname As ESRI.ArcGIS.esriSystem.IName

            ' Any error from the factory is swallowed, leaving iname unassigned so the property
            ' returns Nothing.
            Try
                iname = CType(CType(New AHGPFunctionFactory, IGPFunctionFactory).GetFunctionName("UpdateVectorData"), ESRI.ArcGIS.esriSystem.IName)
            Catch
            End Try

            Return iname
        End Get
    End Property

    ''' <summary>
    ''' Not bound to the interface; returns Nothing.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing

    End Function

    ''' <summary>
    ''' Returning Nothing gives the framework no custom renderer for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing

    End Function

    ''' <summary>
    ''' The stored Long is converted here because the interface expects Integer.
    ''' </summary>
    Public ReadOnly Property HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            ' Reference the Help Context Id 

            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Not bound to the interface; the interface member below is IsLicensed.
    ''' </summary>
    Public Function IsLicensed1() As Boolean
        Return False

    End Function

    ''' <summary>
    ''' Returns True unconditionally, so the tool never reports itself as unlicensed.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' The getter has no body, so it returns Nothing.
    ''' </summary>
    Public ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
        End Get
    End Property

    ''' <summary>
    ''' Builds a new array on every call and, as a side effect, (re)acquires the configuration
    ''' manager. A failure anywhere returns Nothing after logging, which Validate would then cache
    ''' in m_parameters.
    ''' </summary>
    Public ReadOnly Property ParameterInfo As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            ParameterInfo = New ESRI.ArcGIS.esriSystem.Array

            Try
                ' Created once and kept for Validate, Execute and UpdateVectorData.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
                ' Looks for a configuration manager already attached to the current map;
                ' m_configNodeName is both the lookup input and, on the fallback path, the output.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' Fallback: loads the XML from the application folder. LoadXml's return becomes
                ' the node name that Execute and UpdateVectorData later use.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map-held manager, only the map element name is recorded; the node
                    ' name is left as it was.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' One domain object is shared by all three parameters, restricting each to local
                ' and remote database workspaces, so file-system workspaces are rejected during
                ' validation.
                Dim V As New ESRI.ArcGIS.Geoprocessing.GPWorkspaceDomain

                V.AddType(esriLocalDatabaseWorkspace)
                V.AddType(esriRemoteDatabaseWorkspace)

                ' Original workspace; its contents are copied to the updated workspace by Execute
                ' and never edited directly.
                Dim pInW0 As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                With pInW0
                    .Name = "orig_workspace"
                    .DisplayName = "Input Original Workspace"
                    .DataType = New ESRI.ArcGIS.Geodatabase.DEWorkspaceType
                    ' The empty initial value leaves the parameter unset until the user supplies a
                    ' workspace.
                    .Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirectionInput)
                    .Direction = esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterTypeRequired
                    .Domain = V
                End With

                ParameterInfo.Add(pInW0)
                ' Must equal this parameter's position in the array, since Execute indexes
                ' paramvalues with it.
                m_origworkspaceindex = 0

                ' Source of the changed catchments and their related features to bring in.
                Dim pInW1 As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                With pInW1
                    .Name = "new_workspace"
                    .DisplayName = "Input New Workspace"
                    .DataType = New ESRI.ArcGIS.Geodatabase.DEWorkspaceType
                    .Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirectionInput)
                    .Direction = esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterTypeRequired
                    .Domain = V
                End With

                ParameterInfo.Add(pInW1)
                m_newworkspaceindex = 1

                ' Destination; Execute creates it with the Copy tool, and every deletion and
                ' append in UpdateVectorData targets it.
                Dim pInW2 As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                With pInW2
                    .Name = "updated_workspace"
                    .DisplayName = "Output Updated Workspace"
                    .DataType = New ESRI.ArcGIS.Geodatabase.DEWorkspaceType
                    ' Declared with the output direction so the framework treats the path as a
                    ' result to be written, not an existing input.
                    .Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirectionOutput)
                    .Direction = esriGPParameterDirectionOutput
                    .ParameterType = esriGPParameterTypeRequired
                    .Domain = V
                End With

                ParameterInfo.Add(pInW2)
                m_updatedworkspaceindex = 2


            Catch ex As Exception
                ' The whole array is discarded on any failure, so a partly built parameter list is
                ' never returned.
                ApConfig.Write2Log(ex.ToString)
                ParameterInfo = Nothing

            Finally
                ' Forces collection and finalizer runs so COM wrappers created while building the
                ' parameters are released promptly.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Not bound to the interface; forwards directly to Validate.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

    ''' <summary>
    ''' Runs on each dialog or command-line validation pass and returns the messages the framework
    ''' shows for each parameter.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' The first call also runs ParameterInfo's configuration loading, which is what leaves
            ' m_apProgMgr and m_configNodeName ready for Execute.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            ' When the framework asks for value updates, UpdateParameters runs before internal
            ' validation, so any values it set would be validated in the same pass.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            ' Framework validation checks each value against the cached definitions, including the
            ' workspace domain.
            Dim gpMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, gpMsgs)

            Return gpMsgs
        Catch ex As Exception
            ' Any exception becomes a message set holding a single error (code 2) with the
            ' exception text, so the caller always receives a usable object.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs

        End Try
    End Function

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    ''' <summary>
    ''' Run order: confirm both configuration nodes exist, unpack the three workspace values, copy
    ''' the original workspace to the updated path, then apply the update. Errors go into message
    ''' rather than propagating.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim emsg As String
        Dim pMapUnits As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pSCnode As System.Xml.XmlNode
        Dim pGPValue As IGPValue
        Dim pParam As IGPParameter
        Dim pNewworkspaceGPValue As IGPValue
        Dim pNewworkspaceParam As IGPParameter
        Dim pUpdatedworkspaceGPValue As IGPValue
        Dim pUpdatedworkspaceParam As IGPParameter

        Try

            ' The NEWLAYERS node is queried only when ORIGLAYERS exists, so a configuration
            ' lacking both reports only the ORIGLAYERS error.
            pSCnode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "UpdateVectorData", "ApLayers[@TagName='ORIGLAYERS']", "", "")
            If Not pSCnode Is Nothing Then
                pSCnode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "UpdateVectorData", "ApLayers[@TagName='NEWLAYERS']", "", "")
            Else
                emsg = "Configuration node UpdateVectorData/ApLayers[@TagName='ORIGLAYERS'] not found."
                message.AddError(2, emsg)
                Exit Sub
            End If
            ' Reached with pSCnode holding the NEWLAYERS lookup result; a missing node stops
            ' before any data is copied.
            If pSCnode Is Nothing Then
                emsg = "Configuration node UpdateVectorData/ApLayers[@TagName='NEWLAYERS'] not found."
                message.AddError(2, emsg)
                Exit Sub
            End If

            ' The stored indices map each value back to the parameter declared at that position in
            ' ParameterInfo.
            pParam = paramvalues.Element(m_origworkspaceindex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            pNewworkspaceParam = paramvalues.Element(m_newworkspaceindex)
            pNewworkspaceGPValue = m_gpUtilities.UnpackGPValue(pNewworkspaceParam)
            pUpdatedworkspaceParam = paramvalues.Element(m_updatedworkspaceindex)
            pUpdatedworkspaceGPValue = m_gpUtilities.UnpackGPValue(pUpdatedworkspaceParam)

            'need to export (copy the first workspace to the updated workspace
            Dim parameters As IVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            ' Copy tool inputs: source workspace, then output path. All later edits go to this
            ' copy, leaving the original workspace unchanged.
            parameters.Add(pGPValue)
            parameters.Add(pUpdatedworkspaceGPValue)
            m_geoProcessor.Execute("Copy_Management", parameters, Nothing)
            ' emsg is passed by reference and collects every reason UpdateVectorData gives for
            ' returning False, including several missing-layer lines joined by line breaks.
            If Not UpdateVectorData(pNewworkspaceGPValue, pUpdatedworkspaceGPValue, trackcancel, message, emsg) Then message.AddError(2, emsg)


        Catch ex As Exception
            ' Unexpected failures are reported with code -422 and the full exception text,
            ' including the stack trace.
            message.AddError(-422, String.Concat("AHUpdateVectorData: ", ex.ToString))
        Finally
            If Not (pMapUnits Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pMapUnits)
                pMapUnits = Nothing
            End If
        End Try


    End Sub


#End Region

#Region "Geoprocessing Routines"
    ''' <summary>
    ''' Reads the IsError flag from the message set. A failed cast is logged instead of raised, so
    ''' Validate still returns its messages.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Dim bErrors As Boolean
        Try
            bErrors = CType(Messages, IGPMessage).IsError

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

    End Sub

#End Region
    ''' <summary>
    ''' Applies the update to the already-copied workspace. It validates the configured layers and
    ''' required fields in both workspaces and replaces the HydroID table. It then selects the
    ''' changed original catchments and deletes the features of every related layer, either by
    ''' location or by attribute join. Drainage boundaries, boundary drainage lines and hydro edges
    ''' along the changed area are cleaned up next, and the changed catchments themselves are
    ''' deleted. The related new features and new catchments are then appended. Returns False with
    ''' sMsg set on any validation failure or exception.
    ''' </summary>
    Private Function UpdateVectorData(ByVal newworkspaceGPValue As ESRI.ArcGIS.Geodatabase.IGPValue, ByVal updatedworkspaceGPValue As ESRI.ArcGIS.Geodatabase.IGPValue _
                                , Optional ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing _
                        , Optional ByRef sMsg As String = "" _
                               ) As Boolean
        Dim bSuccess As Boolean
        Dim pConfigNode As System.Xml.XmlNode
        Dim pUpdatedWS As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pNewWS As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim cLayer As ApLayer
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pFCCatchOrig As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim cApLayersOrig As ApLayers
        Dim cApLayersNew As ApLayers
        Dim bLayerMissing As Boolean = False
        Dim bFieldMissing As Boolean = False
        Dim pGP As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
        Dim parameters As ESRI.ArcGIS.esriSystem.IVariantArray
        Dim cField As ApField

        ' Key names looked up in each layer's additional parameters. Those are read through
        ' GetAdditionalParams with ';' and '=' as its separator arguments: SEARCHBY picks the
        ' search mode, SPREL the spatial relation, WHERECLAUSE and WHEREOP an extra filter and how
        ' it combines, FIELDS the link fields, and SPCOMPLAYER the comparison layer.
        Dim STOPRGWFTS As String = "SEARCHBY"
        Dim STOPRGWFLDNAME As String = "SPREL"
        Dim STOPRGWWHERECLAUSEINFO As String = "WHERECLAUSE"
        Dim STOPRGWWHEREOPINFO As String = "WHEREOP"
        Dim STOPRGWFIELDSINFO As String = "FIELDS"
        Dim STOPRGWSPCOMP As String = "SPCOMPLAYER"

        ' Read from SEARCHBY: bit 1 enables location settings and bit 2 field-list settings, but
        ' the Select Case statements act only on exactly 1 or 2. Any other parsed value makes no
        ' selection, deletion or append for that layer.
        Dim StepSearch As Integer
        ' These settings are declared once for the whole method, so a layer whose configuration
        ' does not reset one keeps the previous layer's value. For example, sFields is replaced
        ' only when FIELDS is non-empty.
        Dim relType As String = "INTERSECT"
        Dim spCompLayer As String = ""
        Dim sFieldsLine As String = ""
        Dim sFields() As String = New String() {}
        Dim sWhereClause As String = ""
        Dim sWhereClauseOP As String = "AND"
        ' The caller's geoprocessor settings are captured so the Finally block can restore them
        ' whatever path the method takes.
        Dim bAddOutputsToMap As Boolean
        Dim bOverwriteOutput As Boolean
        Dim rowCount As Integer = 0
        Dim origCatchCount As Integer = 0
        Dim newCatchCount As Integer = 0
        ' Ensures the changed catchments are dissolved only once; both the SPCOMPLAYER path and
        ' the drainage boundary step reuse the single _orig_diss output.
        Dim bDissolved As Boolean = False
        Dim tempFolder As String
        Dim pTempRasterWS As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pTempGDB As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim bCreated As Boolean
        ' Largest group size among boundary drainage lines with identical shapes; sets how many
        ' extra hydro edge passes run.
        Dim maxDuplicates As Integer = 0
        Try
            bSuccess = True
            bAddOutputsToMap = pGP.AddOutputsToMap
            bOverwriteOutput = pGP.OverwriteOutput
            ' Overwrite lets reruns replace the temporary _orig_diss and _ext datasets in
            ' AHTemp.gdb. Not adding outputs keeps the many intermediate layers out of the map.
            pGP.OverwriteOutput = True
            pGP.AddOutputsToMap = False

            ' The original-layer definitions are read again here because Execute only checked that
            ' the node exists.
            pConfigNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "UpdateVectorData", "ApLayers[@TagName='ORIGLAYERS']", "", "")
            cApLayersOrig = m_apProgMgr.GetApLayers(pConfigNode, "TagName")
            ' Both workspaces are opened from the parameter text. The updated one is the copy
            ' Execute just made, so "original workspace" in the messages below refers to it.
            pUpdatedWS = m_apProgMgr.pUtils.OpenFeatureWorkspace(updatedworkspaceGPValue.GetAsText())
            pNewWS = m_apProgMgr.pUtils.OpenFeatureWorkspace(newworkspaceGPValue.GetAsText())
            ' Only the updated workspace's validity is checked first; each failure returns
            ' immediately with a single message.
            If pUpdatedWS Is Nothing Then
                sMsg = "workspace " & updatedworkspaceGPValue.GetAsText() & " is not valid."
                bSuccess = False
                Return bSuccess
            End If
            If pNewWS Is Nothing Then
                sMsg = "workspace " & newworkspaceGPValue.GetAsText() & " is not valid."
                bSuccess = False
                Return bSuccess
            End If

            'check layers and required fields in the original workspace
            For Each cLayer In cApLayersOrig.Values
                ' Every configured original layer is checked before anything changes. Missing
                ' layers and missing required fields are all gathered into sMsg, one per line, and
                ' reported together once both loops finish.
                If cLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                    pFC = ApConfigWork.pApProgMgr.pUtils.OpenFeatureClass(CType(pUpdatedWS, IFeatureWorkspace), cLayer.Name)
                    ' If the feature class was not found, the cast yields Nothing and the layer is
                    ' reported as missing below.
                    pTable = CType(pFC, ITable)
                ElseIf cLayer.LayerType = ApLayer.ApLayerType.Table Then
                    pTable = ApConfigWork.pApProgMgr.pUtils.OpenTable(pUpdatedWS, cLayer.Name, "")
                Else
                    pTable = Nothing
                End If
                If pTable Is Nothing Then
                    bLayerMissing = True
                    If sMsg = "" Then
                        sMsg = cLayer.Name & " not found in original workspace."
                    Else
                        sMsg = sMsg & vbCrLf & cLayer.Name & " not found in original workspace."
                    End If
                Else
                    For Each cField In cLayer.Fields.Values
                        ' Only fields flagged Required are checked; FindField returns -1 when the
                        ' name is absent.
                        If cField.Required AndAlso pTable.Fields.FindField(cField.Name) = -1 Then
                            bFieldMissing = True
                            If sMsg = "" Then
                                sMsg = "Required field " & cField.Name & " does not exist in " & cLayer.Name & " in original workspace."
                            Else
                                sMsg = sMsg & vbCrLf & "Required field " & cField.Name & " does not exist in " & cLayer.Name & " in original workspace."
                            End If
                        End If
                    Next
                End If
            Next

            'check layers and required fields in the new workspace
            pConfigNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "UpdateVectorData", "ApLayers[@TagName='NEWLAYERS']", "", "")
            ' Same check against the new workspace using the NEWLAYERS definitions, appending to
            ' the same sMsg.
            cApLayersNew = m_apProgMgr.GetApLayers(pConfigNode, "TagName")
            For Each cLayer In cApLayersNew.Values
                If cLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                    pFC = m_apProgMgr.pUtils.OpenFeatureClass(CType(pNewWS, IFeatureWorkspace), cLayer.Name)
                    pTable = CType(pFC, ITable)
                ElseIf cLayer.LayerType = ApLayer.ApLayerType.Table Then
                    pTable = m_apProgMgr.pUtils.OpenTable(pNewWS, cLayer.Name, "")
                Else
                    pTable = Nothing
                End If
                If pTable Is Nothing Then
                    bLayerMissing = True
                    If sMsg = "" Then
                        sMsg = cLayer.Name & " not found in new workspace."
                    Else
                        sMsg = sMsg & vbCrLf & cLayer.Name & " not found in new workspace."
                    End If
                Else
                    For Each cField In cLayer.Fields.Values
                        If cField.Required AndAlso pTable.Fields.FindField(cField.Name) = -1 Then
                            bFieldMissing = True
                            If sMsg = "" Then
                                sMsg = "Required field " & cField.Name & " does not exist in " & cLayer.Name & " in new workspace."
                            Else
                                sMsg = sMsg & vbCrLf & "Required field " & cField.Name & " does not exist in " & cLayer.Name & " in new workspace."
                            End If
                        End If
                    Next
                End If
            Next

            ' Fails only after both workspaces are checked, so one run reports every missing layer
            ' and field at once.
            If bLayerMissing Or bFieldMissing Then
                bSuccess = False
                Return bSuccess
            End If

            ' The temporary folder hosts AHTemp.gdb, which holds the dissolved catchments and the
            ' extracted _ext datasets. Those datasets are written there and not deleted by this
            ' method.
            tempFolder = ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempRasterWorkspace("")
            pTempRasterWS = m_apProgMgr.pUtils.OpenRasterWorkspace(tempFolder)
            pTempGDB = m_apProgMgr.pUtils.Try2OpenOrCreateFileGDB(tempFolder, "AHTemp.gdb", 0, bCreated, Nothing, True)

            'replace the HydroID table content with the new one
            parameters = New VarArray
            ' Order matters: all rows in the updated copy's HydroID table are deleted before the
            ' new workspace's rows are appended with NO_TEST (no schema match check). The table
            ' thus ends up holding exactly the new workspace's records rather than a union.
            parameters.Add(pUpdatedWS.PathName & "\" & ApConfigWork.C_HYDROIDTABLENAME)
            pGP.Execute("DeleteRows_management", parameters, trackCancel)
            parameters = New VarArray
            parameters.Add(pNewWS.PathName & "\" & ApConfigWork.C_HYDROIDTABLENAME)
            parameters.Add(pUpdatedWS.PathName & "\" & ApConfigWork.C_HYDROIDTABLENAME)
            parameters.Add("NO_TEST")
            pGP.Execute("Append_management", parameters, Nothing)

            Dim Dcollect As dCollection
            Dim catchWhere As String
            Dim countStr As String
            ' The original configuration must include a layer tagged Catchment; without it nothing
            ' is removed or added.
            Dim catchOrigLayer As ApLayer = cApLayersOrig.GetApLayerByTagName("Catchment")
            If catchOrigLayer Is Nothing Then
                sMsg = "Catchment feature class not defined."
                bSuccess = False
                Return bSuccess
            End If
            ' The catchment layer's WHERECLAUSE picks the changed catchments. With no additional
            ' parameters or an empty clause, the whole removal stage is skipped.
            Dcollect = catchOrigLayer.GetAdditionalParams("", ";", "=", False)
            Dim catchNewLayer As ApLayer
            Dim pFCCatchNew As ESRI.ArcGIS.Geodatabase.IFeatureClass
            If Not Dcollect Is Nothing Then
                catchWhere = CStr(Dcollect.GetValueString(STOPRGWWHERECLAUSEINFO, ""))
                If catchWhere <> "" Then
                    ' Two layers are built: _orig_all over the full class with the changed
                    ' catchments selected, and _orig made from it. Make Feature Layer honours an
                    ' existing selection, so _orig contains only the changed catchments. _orig_all
                    ' keeps its selection so the final delete removes just those.
                    pFCCatchOrig = m_apProgMgr.pUtils.OpenFeatureClass(CType(pUpdatedWS, IFeatureWorkspace), catchOrigLayer.Name)
                    parameters = New VarArray
                    parameters.Add(pFCCatchOrig)
                    parameters.Add(catchOrigLayer.Name & "_orig_all")
                    parameters.Add("")
                    pGP.Execute("MakeFeatureLayer_management", parameters, trackCancel)
                    parameters = New VarArray
                    parameters.Add(catchOrigLayer.Name & "_orig_all")
                    parameters.Add("NEW_SELECTION")
                    parameters.Add(catchWhere)
                    pGP.Execute("SelectLayerByAttribute_management", parameters, trackCancel)
                    parameters = New VarArray
                    parameters.Add(catchOrigLayer.Name & "_orig_all")
                    parameters.Add(catchOrigLayer.Name & "_orig")
                    parameters.Add("")
                    pGP.Execute("MakeFeatureLayer_management", parameters, trackCancel)
                    parameters = New VarArray
                    parameters.Add(catchOrigLayer.Name & "_orig")
                    ' GetCount returns its result as text. For example "12" passes the numeric
                    ' test and sets origCatchCount to 12, while "0" skips all removal.
                    countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                    If IsNumeric(countStr) AndAlso CDbl(countStr) > 0 Then
                        origCatchCount = CInt(countStr)
                        Dim drainageBoundaryLayer As ApLayer
                        Dim boundaryDrainageLineLayer As ApLayer
                        Dim hydroEdgeLayer As ApLayer

                        'remove the original features related to the changed catchments
                        For Each cLayer In cApLayersOrig.Values
                            ' Every non-catchment original layer with additional parameters gets
                            ' an _orig layer or table view here, and its related rows are removed.
                            If cLayer.TagName <> "Catchment" Then
                                Dcollect = cLayer.GetAdditionalParams("", ";", "=", False)
                                If Not Dcollect Is Nothing Then
                                    Dim isFeatureClass As Boolean
                                    Try
                                        ' A missing or non-integer SEARCHBY falls back to 1,
                                        ' search by location.
                                        If Integer.TryParse(CStr(Dcollect.GetValueString(STOPRGWFTS, "1")), StepSearch) = False Then
                                            StepSearch = 1
                                        End If

                                        Try
                                            ' Bit test: SEARCHBY=1 or 3 reads SPREL and
                                            ' SPCOMPLAYER; 2 or 3 reads FIELDS.
                                            If (StepSearch And 1) = 1 Then
                                                relType = CStr(Dcollect.GetValueString(STOPRGWFLDNAME, "INTERSECT"))
                                                spCompLayer = CStr(Dcollect.GetValueString(STOPRGWSPCOMP, ""))
                                                ' SPCOMPLAYER=DISSOLVED (case and surrounding blanks
                                                ' ignored) dissolves all changed catchments into one
                                                ' multipart polygon in the temp geodatabase.
                                                ' Location tests then compare against the outline of
                                                ' the changed area instead of each catchment. Done
                                                ' once per run.
                                                If spCompLayer <> "" AndAlso Trim(UCase(spCompLayer)) = "DISSOLVED" AndAlso Not bDissolved Then
                                                    parameters = New VarArray
                                                    parameters.Add(catchOrigLayer.Name & "_orig")
                                                    parameters.Add(pTempGDB.PathName & "\" & catchOrigLayer.Name & "_orig_diss")
                                                    parameters.Add("")
                                                    parameters.Add("")
                                                    parameters.Add("MULTI_PART")
                                                    pGP.Execute("Dissolve_management", parameters, trackCancel)
                                                    bDissolved = True
                                                End If
                                            End If

                                            If (StepSearch And 2) = 2 Then
                                                sFieldsLine = CStr(Dcollect.GetValueString(STOPRGWFIELDSINFO, ""))
                                                If sFieldsLine <> "" Then
                                                    ' FIELDS is split on commas, e.g.
                                                    ' "DrainID,NextDownID" gives two link fields and
                                                    ' therefore two join passes below.
                                                    sFields = sFieldsLine.Split(",".ToCharArray())
                                                End If
                                            End If
                                        Catch ex As Exception

                                        End Try

                                        ' An empty WHEREOP leaves sWhereClauseOP empty, which the
                                        ' selection step treats like AND.
                                        sWhereClause = CStr(Dcollect.GetValueString(STOPRGWWHERECLAUSEINFO, ""))
                                        If sWhereClause <> "" Then
                                            sWhereClauseOP = CStr(Dcollect.GetValueString(STOPRGWWHEREOPINFO, ""))
                                        End If
                                    Catch ex As Exception

                                    End Try

                                    ' Each layer is opened from the updated workspace and wrapped
                                    ' as Name_orig. Later steps address these layers only by that
                                    ' name, including the drainage boundary clean-up and the
                                    ' appends from the new workspace.
                                    isFeatureClass = True
                                    If cLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                                        pFC = m_apProgMgr.pUtils.OpenFeatureClass(CType(pUpdatedWS, IFeatureWorkspace), cLayer.Name)
                                    ElseIf cLayer.LayerType = ApLayer.ApLayerType.Table Then
                                        pTable = m_apProgMgr.pUtils.OpenTable(pUpdatedWS, cLayer.Name, "")
                                        isFeatureClass = False
                                    End If
                                    If isFeatureClass Then
                                        parameters = New VarArray
                                        parameters.Add(pFC)
                                        parameters.Add(cLayer.Name & "_orig")
                                        parameters.Add("")
                                        pGP.Execute("MakeFeatureLayer_management", parameters, trackCancel)
                                    Else
                                        parameters = New VarArray
                                        parameters.Add(pTable)
                                        parameters.Add(cLayer.Name & "_orig")
                                        parameters.Add("")
                                        pGP.Execute("MakeTableView_management", parameters, trackCancel)
                                    End If

                                    ' Only 1 (location) and 2 (attribute) are handled.
                                    Select Case StepSearch
                                        Case 1
                                            'search by location
                                            parameters = New VarArray
                                            ' Selects this layer's features that meet the SPREL
                                            ' relation (default INTERSECT) with the changed
                                            ' catchments or, for DISSOLVED, with their dissolved
                                            ' outline.
                                            parameters.Add(cLayer.Name & "_orig")
                                            parameters.Add(relType)
                                            If Trim(UCase(spCompLayer)) = "DISSOLVED" Then
                                                parameters.Add(pTempGDB.PathName & "\" & catchOrigLayer.Name & "_orig_diss")
                                            Else
                                                parameters.Add(catchOrigLayer.Name & "_orig")
                                            End If
                                            parameters.Add("")
                                            parameters.Add("NEW_SELECTION")
                                            pGP.Execute("SelectLayerByLocation_management", parameters, trackCancel)
                                            If sWhereClause <> "" Then
                                                parameters = New VarArray
                                                parameters.Add(cLayer.Name & "_orig")
                                                ' WHEREOP AND narrows the location selection to rows
                                                ' also matching WHERECLAUSE; OR adds matching rows;
                                                ' any other value, including empty, narrows like
                                                ' AND.
                                                If Trim(UCase(sWhereClauseOP)) = "AND" Then
                                                    parameters.Add("SUBSET_SELECTION")
                                                ElseIf Trim(UCase(sWhereClauseOP)) = "OR" Then
                                                    parameters.Add("ADD_TO_SELECTION")
                                                Else
                                                    parameters.Add("SUBSET_SELECTION")
                                                End If
                                                parameters.Add(sWhereClause)
                                                pGP.Execute("SelectLayerByAttribute_management", parameters, trackCancel)
                                            End If
                                            parameters = New VarArray
                                            parameters.Add(cLayer.Name & "_orig")
                                            ' Delete Features removes only the selected features
                                            ' of the layer, so the count read just before is
                                            ' exactly what is reported as removed.
                                            countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                                            If IsNumeric(countStr) AndAlso CDbl(countStr) > 0 Then
                                                parameters = New VarArray
                                                parameters.Add(cLayer.Name & "_orig")
                                                pGP.Execute("DeleteFeatures_management", parameters, trackCancel)
                                                If Not messages Is Nothing Then
                                                    messages.AddMessage(countStr & " " & cLayer.Name & " feature(s) removed.")
                                                End If
                                            End If
                                        Case 2
                                            'search by attribute
                                            rowCount = 0
                                            ' Each FIELDS entry is handled in turn: join it to the
                                            ' catchment HydroID, select rows whose joined
                                            ' catchment has IsChanged = 1, drop the join, delete
                                            ' the selection. Per-field counts are summed, e.g. 4
                                            ' rows via DrainID plus 2 via NextDownID reports 6.
                                            For i = 0 To sFields.Length - 1
                                                parameters = New VarArray
                                                parameters.Add(cLayer.Name & "_orig")
                                                parameters.Add(sFields(i))
                                                parameters.Add(catchOrigLayer.Name & "_orig")
                                                parameters.Add("HydroID")
                                                parameters.Add("KEEP_ALL")
                                                pGP.Execute("AddJoin_Management", parameters, trackCancel)
                                                parameters = New VarArray
                                                parameters.Add(cLayer.Name & "_orig")
                                                parameters.Add("NEW_SELECTION")
                                                ' The qualifier is the literal table name Catchment,
                                                ' so the clause resolves only when the catchment
                                                ' feature class carries that name.
                                                parameters.Add("Catchment.IsChanged = 1")
                                                pGP.Execute("SelectLayerByAttribute_management", parameters, trackCancel)
                                                ' The join is removed before deleting so the delete
                                                ' works on the layer's own table; a failure to
                                                ' remove it is ignored.
                                                Try
                                                    parameters = New VarArray
                                                    parameters.Add(cLayer.Name & "_orig")
                                                    parameters.Add(catchOrigLayer.Name)
                                                    pGP.Execute("RemoveJoin_Management", parameters, trackCancel)
                                                Catch ex As Exception
                                                End Try
                                                parameters = New VarArray
                                                parameters.Add(cLayer.Name & "_orig")
                                                countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                                                If IsNumeric(countStr) AndAlso CDbl(countStr) > 0 Then
                                                    rowCount = rowCount + CInt(countStr)
                                                    parameters = New VarArray
                                                    parameters.Add(cLayer.Name & "_orig")
                                                    ' Feature layers use Delete Features and table views
                                                    ' use Delete Rows; the flag was set when the layer
                                                    ' was opened.
                                                    If isFeatureClass Then
                                                        pGP.Execute("DeleteFeatures_management", parameters, trackCancel)
                                                    Else
                                                        pGP.Execute("DeleteRows_management", parameters, trackCancel)
                                                    End If
                                                End If
                                                ' Leaves the layer unselected before the next
                                                ' field's pass and before the layer is reused as an
                                                ' append target later.
                                                parameters = New VarArray
                                                parameters.Add(cLayer.Name & "_orig")
                                                parameters.Add("CLEAR_SELECTION")
                                                parameters.Add("")
                                                pGP.Execute("SelectLayerByAttribute_management", parameters, trackCancel)
                                            Next
                                            If rowCount > 0 Then
                                                If isFeatureClass Then
                                                    messages.AddMessage(rowCount & " " & cLayer.Name & " feature(s) removed.")
                                                Else
                                                    messages.AddMessage(rowCount & " " & cLayer.Name & " row(s) removed.")
                                                End If
                                            End If
                                    End Select
                                End If
                            End If
                        Next

                        'drainage boundaries along the changed area
                        drainageBoundaryLayer = cApLayersOrig.GetApLayerByTagName("DrainageBoundary")
                        ' The drainage boundary clean-up runs only when a layer tagged
                        ' DrainageBoundary exists. It relies on that layer's _orig layer having
                        ' been made in the loop above, which happens only when the layer has
                        ' additional parameters.
                        boundaryDrainageLineLayer = cApLayersOrig.GetApLayerByTagName("BoundaryDrainageLine")
                        hydroEdgeLayer = cApLayersOrig.GetApLayerByTagName("HydroEdge")
                        If Not drainageBoundaryLayer Is Nothing Then
                            ' The dissolved outline is created here if no layer's SPCOMPLAYER
                            ' setting already produced it.
                            If Not bDissolved Then
                                parameters = New VarArray
                                parameters.Add(catchOrigLayer.Name & "_orig")
                                parameters.Add(pTempGDB.PathName & "\" & catchOrigLayer.Name & "_orig_diss")
                                parameters.Add("")
                                parameters.Add("")
                                parameters.Add("MULTI_PART")
                                pGP.Execute("Dissolve_management", parameters, trackCancel)
                                bDissolved = True
                            End If
                            ' Selects drainage boundaries sharing a line segment with the outline
                            ' of the changed area, and copies them to _orig_ext in the temp
                            ' geodatabase as a join target.
                            parameters = New VarArray
                            parameters.Add(drainageBoundaryLayer.Name & "_orig")
                            parameters.Add("SHARE_A_LINE_SEGMENT_WITH")
                            parameters.Add(pTempGDB.PathName & "\" & catchOrigLayer.Name & "_orig_diss")
                            parameters.Add("")
                            parameters.Add("NEW_SELECTION")
                            pGP.Execute("SelectLayerByLocation_management", parameters, trackCancel)
                            parameters = New VarArray
                            parameters.Add(drainageBoundaryLayer.Name & "_orig")
                            parameters.Add(pTempGDB.PathName & "\" & drainageBoundaryLayer.Name & "_orig_ext")
                            parameters.Add("")
                            pGP.Execute("CopyFeatures_management", parameters, trackCancel)
                            ' Boundary drainage lines whose LinkID equals the HydroID of an
                            ' extracted drainage boundary are selected through a join; rows with
                            ' no match have a null joined HydroID and stay unselected.
                            If Not boundaryDrainageLineLayer Is Nothing Then
                                parameters = New VarArray
                                parameters.Add(boundaryDrainageLineLayer.Name & "_orig")
                                parameters.Add("LinkID")
                                parameters.Add(pTempGDB.PathName & "\" & drainageBoundaryLayer.Name & "_orig_ext")
                                parameters.Add("HydroID")
                                parameters.Add("KEEP_ALL")
                                pGP.Execute("AddJoin_Management", parameters, trackCancel)
                                parameters = New VarArray
                                parameters.Add(boundaryDrainageLineLayer.Name & "_orig")
                                parameters.Add("NEW_SELECTION")
                                parameters.Add(drainageBoundaryLayer.Name & "_orig_ext.HydroID IS NOT NULL")
                                pGP.Execute("SelectLayerByAttribute_management", parameters, trackCancel)
                                Dim hasDuplicates As Boolean
                                Try
                                    parameters = New VarArray
                                    parameters.Add(boundaryDrainageLineLayer.Name & "_orig")
                                    parameters.Add(drainageBoundaryLayer.Name & "_orig_ext")
                                    pGP.Execute("RemoveJoin_Management", parameters, trackCancel)
                                Catch ex As Exception
                                End Try
                                ' The new layer is built while _orig has its selection, so
                                ' _orig_ext holds only the linked boundary drainage lines.
                                parameters = New VarArray
                                parameters.Add(boundaryDrainageLineLayer.Name & "_orig")
                                parameters.Add(boundaryDrainageLineLayer.Name & "_orig_ext")
                                parameters.Add("")
                                pGP.Execute("MakeFeatureLayer_management", parameters, trackCancel)
                                parameters = New VarArray
                                parameters.Add(boundaryDrainageLineLayer.Name & "_orig_ext")
                                ' Find Identical with ONLY_DUPLICATES writes a table listing only
                                ' lines that share a shape with another line. Each row holds the
                                ' input feature id (IN_FID) and a group number (FEAT_SEQ).
                                parameters.Add(pTempGDB.PathName & "\" & boundaryDrainageLineLayer.Name & "_orig_ext_dupl")
                                parameters.Add("Shape")
                                parameters.Add("")
                                parameters.Add("")
                                parameters.Add("ONLY_DUPLICATES")
                                pGP.Execute("FindIdentical_management", parameters, trackCancel)
                                parameters = New VarArray
                                parameters.Add(pTempGDB.PathName & "\" & boundaryDrainageLineLayer.Name & "_orig_ext_dupl")
                                countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                                hasDuplicates = False
                                If IsNumeric(countStr) AndAlso CDbl(countStr) > 0 Then
                                    messages.AddMessage(countStr & " duplicate drainage boundary lines to consider.")
                                    hasDuplicates = True
                                    parameters = New VarArray
                                    parameters.Add(pTempGDB.PathName & "\" & boundaryDrainageLineLayer.Name & "_orig_ext_dupl")
                                    ' Per group, the statistics give the member count
                                    ' (COUNT_IN_FID) and the lowest feature id (MIN_IN_FID). The
                                    ' maximum count becomes maxDuplicates; for groups of 3 and 2
                                    ' identical lines it is 3.
                                    parameters.Add(pTempGDB.PathName & "\" & boundaryDrainageLineLayer.Name & "_orig_ext_dupl_stats")
                                    parameters.Add("IN_FID COUNT;IN_FID MIN")
                                    parameters.Add("FEAT_SEQ")
                                    pGP.Execute("Statistics_analysis", parameters, trackCancel)
                                    Dim pStatsTable As ESRI.ArcGIS.Geodatabase.ITable = m_gpUtilities.OpenTableFromString(pTempGDB.PathName & "\" & boundaryDrainageLineLayer.Name & "_orig_ext_dupl_stats")
                                    Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
                                    Dim pDataStats As ESRI.ArcGIS.Geodatabase.IDataStatistics = Nothing
                                    Dim pStatsResults As ESRI.ArcGIS.esriSystem.IStatisticsResults = Nothing
                                    pCursor = pStatsTable.Search(Nothing, False)
                                    pDataStats = New DataStatistics
                                    pDataStats.Field = "COUNT_IN_FID"
                                    pDataStats.Cursor = pCursor
                                    pStatsResults = pDataStats.Statistics
                                    maxDuplicates = CInt(pStatsResults.Maximum)
                                    ' Release order is statistics object, results, then cursor;
                                    ' each is released only if it was created.
                                    If Not pDataStats Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pDataStats)
                                        pDataStats = Nothing
                                    End If
                                    If Not pStatsResults Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pStatsResults)
                                        pStatsResults = Nothing
                                    End If
                                    If Not pCursor Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                        pCursor = Nothing
                                    End If
                                End If
                                ' First hydro edge pass: select edges identical to the extracted
                                ' boundary lines and copy them. Delete Identical then keeps one
                                ' copy per shape. Finally join the edges back by HydroID and
                                ' delete those still present in the copy, so at most one edge per
                                ' distinct shape goes in this pass.
                                If Not hydroEdgeLayer Is Nothing Then
                                    parameters = New VarArray
                                    parameters.Add(hydroEdgeLayer.Name & "_orig")
                                    parameters.Add("ARE_IDENTICAL_TO")
                                    parameters.Add(boundaryDrainageLineLayer.Name & "_orig_ext")
                                    parameters.Add("")
                                    parameters.Add("NEW_SELECTION")
                                    pGP.Execute("SelectLayerByLocation_management", parameters, trackCancel)
                                    parameters = New VarArray
                                    parameters.Add(hydroEdgeLayer.Name & "_orig")
                                    countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                                    If IsNumeric(countStr) AndAlso CDbl(countStr) > 0 Then
                                        parameters = New VarArray
                                        parameters.Add(hydroEdgeLayer.Name & "_orig")
                                        parameters.Add(pTempGDB.PathName & "\" & hydroEdgeLayer.Name & "_orig_ext")
                                        parameters.Add("")
                                        pGP.Execute("CopyFeatures_management", parameters, trackCancel)
                                        parameters = New VarArray
                                        parameters.Add(pTempGDB.PathName & "\" & hydroEdgeLayer.Name & "_orig_ext")
                                        parameters.Add("Shape")
                                        pGP.Execute("DeleteIdentical_management", parameters, trackCancel)
                                        parameters = New VarArray
                                        parameters.Add(pTempGDB.PathName & "\" & hydroEdgeLayer.Name & "_orig_ext")
                                        countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                                        ' rowCount is the size of the deduplicated copy, the
                                        ' number of edges this pass deletes.
                                        rowCount = CInt(countStr)
                                        parameters = New VarArray
                                        parameters.Add(hydroEdgeLayer.Name & "_orig")
                                        parameters.Add("HydroID")
                                        parameters.Add(pTempGDB.PathName & "\" & hydroEdgeLayer.Name & "_orig_ext")
                                        parameters.Add("HydroID")
                                        parameters.Add("KEEP_ALL")
                                        pGP.Execute("AddJoin_Management", parameters, trackCancel)
                                        parameters = New VarArray
                                        parameters.Add(hydroEdgeLayer.Name & "_orig")
                                        parameters.Add("NEW_SELECTION")
                                        parameters.Add(hydroEdgeLayer.Name & "_orig_ext.HydroID IS NOT NULL")
                                        pGP.Execute("SelectLayerByAttribute_management", parameters, trackCancel)
                                        Try
                                            parameters = New VarArray
                                            parameters.Add(hydroEdgeLayer.Name & "_orig")
                                            parameters.Add(hydroEdgeLayer.Name & "_orig_ext")
                                            pGP.Execute("RemoveJoin_Management", parameters, trackCancel)
                                        Catch ex As Exception
                                        End Try
                                        parameters = New VarArray
                                        parameters.Add(hydroEdgeLayer.Name & "_orig")
                                        pGP.Execute("DeleteFeatures_management", parameters, trackCancel)
                                        If Not messages Is Nothing Then
                                            messages.AddMessage(rowCount & " additional " & hydroEdgeLayer.Name & " feature(s) removed.")
                                        End If
                                        ' KEEP_COMMON limits _orig_ext to lines whose OBJECTID
                                        ' equals a group's MIN_IN_FID, one representative per
                                        ' duplicated shape. The extra passes therefore only touch
                                        ' edges lying on duplicated lines.
                                        If hasDuplicates Then
                                            parameters = New VarArray
                                            parameters.Add(boundaryDrainageLineLayer.Name & "_orig_ext")
                                            parameters.Add("OBJECTID")
                                            parameters.Add(pTempGDB.PathName & "\" & boundaryDrainageLineLayer.Name & "_orig_ext_dupl_stats")
                                            parameters.Add("MIN_IN_FID")
                                            parameters.Add("KEEP_COMMON")
                                            pGP.Execute("AddJoin_Management", parameters, trackCancel)
                                            If Not messages Is Nothing Then
                                                messages.AddMessage("Maximum number of duplicate boundary drainage lines: " & maxDuplicates)
                                            End If
                                            ' Runs maxDuplicates minus one more passes, e.g. 3
                                            ' gives passes 0 and 1, three passes in total with the
                                            ' first. Each pass removes one more edge per
                                            ' duplicated shape and writes to its own temp dataset
                                            ' named with the pass index.
                                            For i = 0 To maxDuplicates - 2
                                                parameters = New VarArray
                                                parameters.Add(hydroEdgeLayer.Name & "_orig")
                                                parameters.Add("ARE_IDENTICAL_TO")
                                                parameters.Add(boundaryDrainageLineLayer.Name & "_orig_ext")
                                                parameters.Add("")
                                                parameters.Add("NEW_SELECTION")
                                                pGP.Execute("SelectLayerByLocation_management", parameters, trackCancel)
                                                parameters = New VarArray
                                                parameters.Add(hydroEdgeLayer.Name & "_orig")
                                                countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                                                If Not messages Is Nothing Then
                                                    messages.AddMessage(countStr & " " & hydroEdgeLayer.Name & " feature(s) associated to duplicates boundary lines - iteration " & (i + 1) & ".")
                                                End If
                                                parameters = New VarArray
                                                parameters.Add(hydroEdgeLayer.Name & "_orig")
                                                parameters.Add(pTempGDB.PathName & "\" & hydroEdgeLayer.Name & "_orig_ext" & i)
                                                parameters.Add("")
                                                pGP.Execute("CopyFeatures_management", parameters, trackCancel)
                                                parameters = New VarArray
                                                parameters.Add(pTempGDB.PathName & "\" & hydroEdgeLayer.Name & "_orig_ext" & i)
                                                parameters.Add("Shape")
                                                pGP.Execute("DeleteIdentical_management", parameters, trackCancel)
                                                parameters = New VarArray
                                                parameters.Add(pTempGDB.PathName & "\" & hydroEdgeLayer.Name & "_orig_ext" & i)
                                                countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                                                rowCount = CInt(countStr)
                                                parameters = New VarArray
                                                parameters.Add(hydroEdgeLayer.Name & "_orig")
                                                parameters.Add("HydroID")
                                                parameters.Add(pTempGDB.PathName & "\" & hydroEdgeLayer.Name & "_orig_ext" & i)
                                                parameters.Add("HydroID")
                                                parameters.Add("KEEP_ALL")
                                                pGP.Execute("AddJoin_Management", parameters, trackCancel)
                                                parameters = New VarArray
                                                parameters.Add(hydroEdgeLayer.Name & "_orig")
                                                parameters.Add("NEW_SELECTION")
                                                parameters.Add(hydroEdgeLayer.Name & "_orig_ext" & i & ".HydroID IS NOT NULL")
                                                pGP.Execute("SelectLayerByAttribute_management", parameters, trackCancel)
                                                Try
                                                    parameters = New VarArray
                                                    parameters.Add(hydroEdgeLayer.Name & "_orig")
                                                    parameters.Add(hydroEdgeLayer.Name & "_orig_ext" & i)
                                                    pGP.Execute("RemoveJoin_Management", parameters, trackCancel)
                                                Catch ex As Exception
                                                End Try
                                                parameters = New VarArray
                                                parameters.Add(hydroEdgeLayer.Name & "_orig")
                                                pGP.Execute("DeleteFeatures_management", parameters, trackCancel)
                                                If Not messages Is Nothing Then
                                                    messages.AddMessage(rowCount & " additional " & hydroEdgeLayer.Name & " feature(s) removed - iteration " & (i + 1) & ".")
                                                End If
                                            Next
                                            ' Drops the statistics join from _orig_ext; failure to
                                            ' remove it is ignored.
                                            Try
                                                parameters = New VarArray
                                                parameters.Add(boundaryDrainageLineLayer.Name & "_orig_ext")
                                                parameters.Add(boundaryDrainageLineLayer.Name & "_orig_ext_dupl_stats")
                                                pGP.Execute("RemoveJoin_Management", parameters, trackCancel)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                End If
                                ' Deletes the boundary drainage lines still selected by the LinkID
                                ' join, after the hydro edges that matched them were removed.
                                parameters = New VarArray
                                parameters.Add(boundaryDrainageLineLayer.Name & "_orig")
                                countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                                If IsNumeric(countStr) AndAlso CDbl(countStr) > 0 Then
                                    rowCount = CInt(countStr)
                                    parameters = New VarArray
                                    parameters.Add(boundaryDrainageLineLayer.Name & "_orig")
                                    pGP.Execute("DeleteFeatures_management", parameters, trackCancel)
                                    If Not messages Is Nothing Then
                                        messages.AddMessage(rowCount & " additional " & boundaryDrainageLineLayer.Name & " feature(s) removed.")
                                    End If
                                End If
                            End If
                            ' Deletes the drainage boundaries still selected by the shared-segment
                            ' test.
                            parameters = New VarArray
                            parameters.Add(drainageBoundaryLayer.Name & "_orig")
                            countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                            If IsNumeric(countStr) AndAlso CDbl(countStr) > 0 Then
                                rowCount = CInt(countStr)
                                parameters = New VarArray
                                parameters.Add(drainageBoundaryLayer.Name & "_orig")
                                pGP.Execute("DeleteFeatures_management", parameters, trackCancel)
                                If Not messages Is Nothing Then
                                    messages.AddMessage(rowCount & " additional " & drainageBoundaryLayer.Name & " feature(s) removed.")
                                End If
                            End If
                        End If
                        ' The changed catchments are deleted last. Until now _orig, built from
                        ' _orig_all, served as the comparison layer for every location and join
                        ' step, and deleting them earlier would have emptied it.
                        parameters = New VarArray
                        parameters.Add(catchOrigLayer.Name & "_orig_all")
                        pGP.Execute("DeleteFeatures_management", parameters, trackCancel)
                    End If
                End If
            End If

            'add the new features
            catchNewLayer = cApLayersNew.GetApLayerByTagName("Catchment")
            ' The new configuration must also include a layer tagged Catchment, or the method
            ' fails after the removals are already done.
            If catchNewLayer Is Nothing Then
                sMsg = "Catchment feature class not defined."
                bSuccess = False
                Return bSuccess
            End If
            Dcollect = catchNewLayer.GetAdditionalParams("", ";", "=", False)
            If Not Dcollect Is Nothing Then
                catchWhere = CStr(Dcollect.GetValueString(STOPRGWWHERECLAUSEINFO, ""))
                If catchWhere <> "" Then
                    ' Here the WHERECLAUSE is applied as the layer's definition query rather than
                    ' as a selection, so _new exposes only the changed new catchments.
                    pFCCatchNew = ApConfigWork.pApProgMgr.pUtils.OpenFeatureClass(CType(pNewWS, IFeatureWorkspace), catchNewLayer.Name)
                    parameters = New VarArray
                    parameters.Add(pFCCatchNew)
                    parameters.Add(catchNewLayer.Name & "_new")
                    parameters.Add(catchWhere)
                    pGP.Execute("MakeFeatureLayer_management", parameters, trackCancel)
                    parameters = New VarArray
                    parameters.Add(catchNewLayer.Name & "_new")
                    countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                    If IsNumeric(countStr) AndAlso CDbl(countStr) > 0 Then
                        newCatchCount = CInt(countStr)
                        ' Mirrors the removal loop over the new layers, with two differences:
                        ' SPCOMPLAYER is not read, and location tests always compare against the
                        ' _new catchments.
                        For Each cLayer In cApLayersNew.Values
                            If cLayer.TagName <> "Catchment" Then
                                Dcollect = cLayer.GetAdditionalParams("", ";", "=", False)
                                If Not Dcollect Is Nothing Then
                                    Dim isFeatureClass As Boolean
                                    Try
                                        If Integer.TryParse(CStr(Dcollect.GetValueString(STOPRGWFTS, "1")), StepSearch) = False Then
                                            StepSearch = 1
                                        End If

                                        Try
                                            If (StepSearch And 1) = 1 Then
                                                relType = CStr(Dcollect.GetValueString(STOPRGWFLDNAME, "INTERSECT"))
                                            End If

                                            If (StepSearch And 2) = 2 Then
                                                sFieldsLine = CStr(Dcollect.GetValueString(STOPRGWFIELDSINFO, ""))
                                                If sFieldsLine <> "" Then
                                                    sFields = sFieldsLine.Split(",".ToCharArray())
                                                End If
                                            End If
                                        Catch ex As Exception

                                        End Try

                                        sWhereClause = CStr(Dcollect.GetValueString(STOPRGWWHERECLAUSEINFO, ""))
                                        If sWhereClause <> "" Then
                                            sWhereClauseOP = CStr(Dcollect.GetValueString(STOPRGWWHEREOPINFO, ""))
                                        End If
                                    Catch ex As Exception

                                    End Try

                                    isFeatureClass = True
                                    If cLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                                        ' Related layers are opened from the new workspace under
                                        ' their own names.
                                        pFC = ApConfigWork.pApProgMgr.pUtils.OpenFeatureClass(CType(pNewWS, IFeatureWorkspace), cLayer.Name)
                                    ElseIf cLayer.LayerType = ApLayer.ApLayerType.Table Then
                                        pTable = ApConfigWork.pApProgMgr.pUtils.OpenTable(pNewWS, cLayer.Name, "")
                                        isFeatureClass = False
                                    End If
                                    If isFeatureClass Then
                                        parameters = New VarArray
                                        parameters.Add(pFC)
                                        parameters.Add(cLayer.Name & "_new")
                                        parameters.Add("")
                                        pGP.Execute("MakeFeatureLayer_management", parameters, trackCancel)
                                    Else
                                        parameters = New VarArray
                                        parameters.Add(pTable)
                                        parameters.Add(cLayer.Name & "_new")
                                        parameters.Add("")
                                        pGP.Execute("MakeTableView_management", parameters, trackCancel)
                                    End If

                                    Select Case StepSearch
                                        Case 1
                                            'search by location
                                            parameters = New VarArray
                                            parameters.Add(cLayer.Name & "_new")
                                            parameters.Add(relType)
                                            parameters.Add(catchNewLayer.Name & "_new")
                                            parameters.Add("")
                                            parameters.Add("NEW_SELECTION")
                                            pGP.Execute("SelectLayerByLocation_management", parameters, trackCancel)
                                            If sWhereClause <> "" Then
                                                parameters = New VarArray
                                                parameters.Add(cLayer.Name & "_new")
                                                If Trim(UCase(sWhereClauseOP)) = "AND" Then
                                                    parameters.Add("SUBSET_SELECTION")
                                                ElseIf Trim(UCase(sWhereClauseOP)) = "OR" Then
                                                    parameters.Add("ADD_TO_SELECTION")
                                                Else
                                                    parameters.Add("SUBSET_SELECTION")
                                                End If
                                                parameters.Add(sWhereClause)
                                                pGP.Execute("SelectLayerByAttribute_management", parameters, trackCancel)
                                            End If
                                            parameters = New VarArray
                                            parameters.Add(cLayer.Name & "_new")
                                            countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                                            ' Append copies only the selected features of _new
                                            ' into the layer named Name_orig over the updated
                                            ' workspace. The same layer name must therefore appear
                                            ' in ORIGLAYERS and have had its _orig layer made
                                            ' during the removal stage.
                                            If IsNumeric(countStr) AndAlso CDbl(countStr) > 0 Then
                                                parameters = New VarArray
                                                parameters.Add(cLayer.Name & "_new")
                                                parameters.Add(cLayer.Name & "_orig")
                                                parameters.Add("NO_TEST")
                                                pGP.Execute("Append_management", parameters, Nothing)
                                                If Not messages Is Nothing Then
                                                    messages.AddMessage(countStr & " " & cLayer.Name & " feature(s) added.")
                                                End If
                                            End If
                                        Case 2
                                            'search by attribute
                                            rowCount = 0
                                            ' Same join-select-unjoin sequence as removal, but
                                            ' matching rows are appended to the Name_orig target
                                            ' instead of deleted, and their counts are summed.
                                            For i = 0 To sFields.Length - 1
                                                parameters = New VarArray
                                                parameters.Add(cLayer.Name & "_new")
                                                parameters.Add(sFields(i))
                                                parameters.Add(catchNewLayer.Name & "_new")
                                                parameters.Add("HydroID")
                                                parameters.Add("KEEP_ALL")
                                                pGP.Execute("AddJoin_Management", parameters, trackCancel)
                                                parameters = New VarArray
                                                parameters.Add(cLayer.Name & "_new")
                                                parameters.Add("NEW_SELECTION")
                                                ' Uses the same literal Catchment qualifier as the
                                                ' removal pass, so the new catchment class must
                                                ' carry that name too.
                                                parameters.Add("Catchment.IsChanged = 1")
                                                pGP.Execute("SelectLayerByAttribute_management", parameters, trackCancel)
                                                Try
                                                    parameters = New VarArray
                                                    parameters.Add(cLayer.Name & "_new")
                                                    parameters.Add(catchNewLayer.Name)
                                                    pGP.Execute("RemoveJoin_Management", parameters, trackCancel)
                                                Catch ex As Exception
                                                End Try
                                                parameters = New VarArray
                                                parameters.Add(cLayer.Name & "_new")
                                                countStr = pGP.Execute("GetCount_management", parameters, trackCancel).GetOutput(0).GetAsText()
                                                If IsNumeric(countStr) AndAlso CDbl(countStr) > 0 Then
                                                    rowCount = rowCount + CInt(countStr)
                                                    parameters = New VarArray
                                                    parameters.Add(cLayer.Name & "_new")
                                                    parameters.Add(cLayer.Name & "_orig")
                                                    parameters.Add("NO_TEST")
                                                    pGP.Execute("Append_management", parameters, Nothing)
                                                End If
                                                parameters = New VarArray
                                                parameters.Add(cLayer.Name & "_new")
                                                parameters.Add("CLEAR_SELECTION")
                                                parameters.Add("")
                                                pGP.Execute("SelectLayerByAttribute_management", parameters, trackCancel)
                                            Next
                                            ' Unlike the removal pass, this report is skipped when
                                            ' no message object was passed.
                                            If rowCount > 0 AndAlso Not messages Is Nothing Then
                                                If isFeatureClass Then
                                                    messages.AddMessage(rowCount & " " & cLayer.Name & " feature(s) added.")
                                                Else
                                                    messages.AddMessage(rowCount & " " & cLayer.Name & " row(s) added.")
                                                End If
                                            End If
                                    End Select
                                End If
                            End If
                        Next
                        ' New catchments are appended last, after the related layers, into the
                        ' class behind _orig_all. The count reported is newCatchCount from the
                        ' earlier GetCount.
                        parameters = New VarArray
                        parameters.Add(catchNewLayer.Name & "_new")
                        parameters.Add(catchOrigLayer.Name & "_orig_all")
                        parameters.Add("NO_TEST")
                        pGP.Execute("Append_management", parameters, Nothing)
                        If Not messages Is Nothing Then
                            messages.AddMessage(newCatchCount & " " & catchNewLayer.Name & " feature(s) added.")
                        End If
                        ' Removes only the temporary _orig_all layer, not the catchment data
                        ' beneath it; errors are ignored.
                        Try
                            parameters = New VarArray
                            parameters.Add(catchOrigLayer.Name & "_orig_all")
                            pGP.Execute("Delete_management", parameters, Nothing)
                        Catch ex As Exception
                        End Try
                        ' The removed-catchment count was taken before the deletion made at the
                        ' end of the removal stage.
                        If Not messages Is Nothing Then
                            messages.AddMessage(origCatchCount & " " & catchOrigLayer.Name & " feature(s) removed.")
                        End If

                        'clean up the temporary layers
                        For Each cLayer In cApLayersOrig.Values
                            ' Every _orig and _new layer name is deleted; names that were never
                            ' created raise errors, which are ignored.
                            Try
                                parameters = New VarArray
                                parameters.Add(cLayer.Name & "_orig")
                                pGP.Execute("Delete_management", parameters, Nothing)
                            Catch ex As Exception
                            End Try
                        Next
                        For Each cLayer In cApLayersNew.Values
                            Try
                                parameters = New VarArray
                                parameters.Add(cLayer.Name & "_new")
                                pGP.Execute("Delete_management", parameters, Nothing)
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any geoprocessing failure lands here, returning False with just the exception
            ' message, not the stack trace.
            sMsg = ex.Message
            bSuccess = False
        Finally
            If Not pGP Is Nothing Then
                pGP.OverwriteOutput = bOverwriteOutput
                pGP.AddOutputsToMap = bAddOutputsToMap
            End If
            If Not pTempRasterWS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTempRasterWS)
                pTempRasterWS = Nothing
            End If
            If Not pTempGDB Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTempGDB)
                pTempGDB = Nothing
            End If
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Applies an update using map layers held in ApLayers entries, not workspace paths. cApLayers
    ''' must contain entries tagged Catchment and CatchmentNew, which are removed from the caller's
    ''' collection; every remaining entry is a related layer. It deletes related features for each
    ''' changed original catchment (ISCHANGED=1) and replaces those catchments with the changed new
    ''' ones. It then copies related new features into the map layers' feature classes, inside an
    ''' edit operation, honouring cancellation every 25 catchments.
    ''' </summary>
    Private Function UpdateVectorDataOld(ByVal cApLayers As ApLayers, ByVal cApLayersNewData As ApLayers _
                           , Optional ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing _
                           , Optional ByRef sMsg As String = "" _
                              ) As Boolean
        Dim pGPUt As ESRI.ArcGIS.Geoprocessing.IGPUtilities3
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pFCur As IFeatureCursor
        Dim pCurB As IFeatureCursor
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFeature00 As ESRI.ArcGIS.Geodatabase.IFeature
        Dim mycatHydroID As Integer
        Dim StepSearch As Integer
        Dim pO As ESRI.ArcGIS.esriSystem.IStepProgressor
        ' Timings are kept as ticks. GetDSMsg is given 10000000 ticks per second (one tick is 100
        ' ns), so a 25000000-tick span shows as 2.50 s.
        Dim t0 As Long = DateTime.Now.Ticks
        Dim cLayer0 As ApLayer
        Dim pFLayer0 As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatClass0 As IFeatureClass
        Dim pFLayerW As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim wFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pTable As ITable
        Dim pQFTemp As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pQFTemp2 As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim oHydroIDFldIdx As Integer
        Dim bResult As Boolean = True
        Dim ccstr As String
        Dim FieldName As String
        Dim pPoly0 As ESRI.ArcGIS.Geometry.IPolygon
        Dim pSpatialFilter0 As ISpatialFilter
        Dim ftsOper As String
        Dim pGPr As ESRI.ArcGIS.Geoprocessing.GeoProcessor
        Dim pVns As IVariantArray
        Dim strTmp00 As String = "Features operated:"
        Dim Dcollect As dCollection
        Dim relType As Integer = 1
        Dim sFieldsLine As String = ""
        Dim sFields() As String
        Dim alFields As List(Of String)
        Dim oidList As List(Of Integer)
        Dim oidval As Integer
        Dim codestr As String
        Dim sWhereClause As String = ""
        Dim sWhereClauseOP As String = "AND"
        Dim STOPRGWFTS As String = "SEARCHBY"
        Dim STOPRGWFLDNAME As String = "SPREL"
        Dim STOPRGWWHERECLAUSEINFO As String = "WHERE"
        Dim STOPRGWWHEREOPINFO As String = "WHEREOP"
        Dim STOPRGWFIELDSINFO As String = "FIELDS"
        Dim GPStErr As Boolean = False
        Dim strWhereC As String
        Dim strWhereClauseLine As String
        Dim t2 As Long = DateTime.Now.Ticks
        Dim lstHydroIDs As List(Of String) = New List(Of String)
        Dim cnt0 As Integer
        Dim cnt As Integer

        Try
            ' The tracker is assigned to an IStepProgressor variable with no explicit cast; if
            ' that conversion fails the exception is swallowed and pO stays Nothing, so no
            ' progress bar is shown.
            If Not trackCancel Is Nothing Then
                pO = trackCancel
            Else
                pO = Nothing 'No cancel tracker object
            End If

        Catch ex As Exception

        End Try


        Try
            pGPUt = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            ' Removing both catchment entries from the collection leaves only related layers for
            ' the loops over cApLayers.Values below.
            cLayer0 = cApLayers.GetApLayerByTagName("Catchment")
            pFLayer0 = DirectCast(cLayer0.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            cApLayers.Remove(cLayer0.TagName)
            cLayer0 = cApLayers.GetApLayerByTagName("CatchmentNew")
            pFLayer = DirectCast(cLayer0.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            cApLayers.Remove(cLayer0.TagName)

            pFeatClass0 = pFLayer0.FeatureClass
            pWorkspace = CType(pFeatClass0, IDataset).Workspace
            strWhereClauseLine = pWorkspace.PathName
            ' A missing HYDROID field only records a message here; the method goes on, and the
            ' attribute-based steps later report their own failure.
            oHydroIDFldIdx = pFeatClass0.Fields.FindField("HYDROID")
            If oHydroIDFldIdx < 0 Then
                sMsg = "Field HYDROID does not exist in " & pFLayer0.Name
            End If

            ' ISCHANGED is the flag every selection below uses, so without it the method returns
            ' False before changing anything.
            If pFeatClass0.Fields.FindField("ISCHANGED") = -1 Then
                sMsg = "The field ISCHANGED does not exist in layer " & pFLayer0.Name & "."
                Return False
            End If

            ' Shared filter for the changed catchments, reused by both catchment searches and the
            ' selections.
            pQFTemp = New QueryFilter
            pQFTemp.WhereClause = "ISCHANGED=1"
            pWorkspace = CType(pFLayer.FeatureClass, IDataset).Workspace
            strWhereC = pWorkspace.PathName
            ' Selects the changed new catchments and copies the selection to ChangedCatNew in the
            ' new catchment layer's workspace.
            Dim pFSsrc As IFeatureSelection = pFLayer
            pFSsrc.SelectFeatures(pQFTemp, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
            cnt = pFSsrc.SelectionSet.Count
            pGPr = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            pVns = New VarArray
            pVns.Add(pFLayer.Name)
            pVns.Add(strWhereC & "\" & "ChangedCatNew")
            pGPr.Execute("CopyFeatures_management", pVns, Nothing)
            ApConfigWork.apProgMgr.pUtils.SetMsg("Copy " & cnt & " Changed Catchments (NetCat) to " & strWhereC & "\" & "ChangedCatNew" & " ds=" & ApConfigBasic.GetDSMsg(t2, -1, 10000000, "0.00", "s"))
            t2 = DateTime.Now.Ticks
            ' The changed original catchments go to ChangedCatOrg in that same workspace, and cnt0
            ' becomes their count for progress reporting.
            Dim pFSorg As IFeatureSelection = pFLayer0
            pFSorg.SelectFeatures(pQFTemp, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
            cnt0 = pFSorg.SelectionSet.Count
            pVns = New VarArray
            pVns.Add(pFLayer0.Name)
            pVns.Add(strWhereC & "\" & "ChangedCatOrg")
            pGPr.Execute("CopyFeatures_management", pVns, Nothing)
            ApConfigWork.apProgMgr.pUtils.SetMsg("Copy " & cnt0 & " Changed Catchments (OrgCat) to " & strWhereC & "\" & "ChangedCatOrg" & " ds=" & ApConfigBasic.GetDSMsg(t2, -1, 10000000, "0.00", "s"))
            ' The edit operation opens on the workspace last assigned to pWorkspace, the new
            ' catchment layer's, and is closed in the outer Finally.
            pGPUt.StartEditOperation(CType(pWorkspace, IWorkspaceEdit), False)

            Dim wcntT As Integer
            Dim irowcnt As Integer
            Dim totalRowdelete As Integer
            Dim strlayername As String
            Dim wcnt As Integer
            ' Cancellation and progress are checked once every 25 catchments, e.g. after the 25th
            ' and 50th.
            Dim irowcntT As Integer = 25
            totalRowdelete = 0
            Dim strmsg As String
            Dim pFWS1 As IFeatureWorkspace
            Dim pFC As IFeatureClass

            'Step 1: Delete all features related to the changed catchments
            For Each cLayer0 In cApLayers.Values
                'checking
                If Not trackCancel Is Nothing AndAlso Not trackCancel.Continue() Then
                    GPStErr = True
                    Exit For
                End If

                ' Per related layer: read its search settings, then delete features found from
                ' each changed original catchment. A cancel sets GPStErr and leaves the loop.
                wcntT = 0
                wcnt = 0
                t2 = DateTime.Now.Ticks
                pTable = Nothing
                pFLayerW = Nothing
                sFields = Nothing
                strlayername = cLayer0.Name
                ' Entries without a map layer use their table and have no feature class.
                If cLayer0.pLayer Is Nothing Then
                    pTable = cLayer0.pTable
                    wFC = Nothing
                Else
                    pFLayerW = cLayer0.pLayer
                    wFC = pFLayerW.FeatureClass
                End If

                Dcollect = cLayer0.GetAdditionalParams("", ";", "=", False)
                Try
                    If Integer.TryParse(CStr(Dcollect.GetValueString(STOPRGWFTS, "1")), StepSearch) = False Then
                        StepSearch = 1
                    End If

                    'relationship name
                    Try
                        If (StepSearch And 1) = 1 Then
                            ' Here SPREL is parsed as an integer and later used as a spatial
                            ' relation enumeration value. A missing or non-numeric value falls
                            ' back to 1, the intersects relation.
                            If (Integer.TryParse(CStr(Dcollect.GetValueString(STOPRGWFLDNAME, "1")), relType) = False) Then
                                relType = 1
                            End If

                        End If

                        If (StepSearch And 2) = 2 Then

                            sFieldsLine = CStr(Dcollect.GetValueString(STOPRGWFIELDSINFO, ""))
                            If (sFieldsLine <> "") Then
                                sFields = sFieldsLine.Split(",".ToCharArray())
                            End If
                        End If


                    Catch ex As Exception

                    End Try

                    sWhereClause = CStr(Dcollect.GetValueString(STOPRGWWHERECLAUSEINFO, ""))
                    If (sWhereClause <> "") Then
                        sWhereClauseOP = CStr(Dcollect.GetValueString(STOPRGWWHEREOPINFO, ""))
                    End If
                Catch ex As Exception

                End Try

                ' Only exactly 1 is labelled spatial; 2 and 3 are both labelled attribute.
                ftsOper = IIf(StepSearch = 1, " SearchBy Spatial", " SearchBy Attribute")

                ApConfigWork.pApProgMgr.SetMsg("Operate on " & cLayer0.Name & ftsOper)
                System.Windows.Forms.Application.DoEvents()
                alFields = New List(Of String)
                oidList = New List(Of Integer)
                ' Only FIELDS entries that exist in the layer's feature class are kept, and only
                ' when FIELDS lists more than one name; a single field leaves the list empty.
                If (StepSearch And 2) = 2 Then
                    If Not (sFields Is Nothing) Then
                        If sFields.Length > 1 Then
                            For Each FieldName In sFields
                                If wFC.Fields.FindField(FieldName) >= 0 Then alFields.Add(FieldName)
                            Next
                        End If
                    End If
                End If

                ' Location mode: each changed original catchment's shape becomes a spatial filter.
                ' Its HydroID is matched against each kept field, joined with OR, and WHERECLAUSE
                ' is joined by WHEREOP. With HydroID 105, fields DrainID and NextDownID, WHERE
                ' "X=1" and op AND, the clause is "DrainID=105 or NextDownID=105 AND X=1".
                If (StepSearch And 1) = 1 Then
                    'step 1, get
                    Try

                        ' The progress bar is reset only when more than one changed catchment
                        ' exists.
                        If cnt0 > 1 AndAlso Not pO Is Nothing Then
                            pO.Hide() 'Must restore back if processor being used 
                            pO.MinRange = 0
                            pO.MaxRange = cnt0
                            pO.StepValue = irowcntT
                            pO.Message = "Process " & wFC.AliasName
                            pO.Position = 0
                            pO.Show()
                        End If

                        irowcnt = 0
                        wcnt = 0

                        pFCur = pFeatClass0.Search(pQFTemp, False)
                        ' Cursor over the changed original catchments; its Finally releases it if
                        ' the loop stops early.
                        pFeature = pFCur.NextFeature

                        While Not pFeature Is Nothing
                            wcnt += 1
                            Try

                                pPoly0 = pFeature.Shape
                                pSpatialFilter0 = New SpatialFilter
                                pSpatialFilter0.GeometryField = wFC.ShapeFieldName
                                pSpatialFilter0.SpatialRel = relType
                                pSpatialFilter0.Geometry = pPoly0
                                ccstr = ""

                                If oHydroIDFldIdx > 0 AndAlso alFields.Count > 0 Then

                                    mycatHydroID = CInt(pFeature.Value(oHydroIDFldIdx))

                                    For Each FieldName In alFields
                                        If ccstr = "" Then
                                            ccstr = FieldName & "=" & mycatHydroID
                                        Else
                                            ccstr = ccstr & " or " & FieldName & "=" & mycatHydroID
                                        End If
                                    Next
                                End If


                                If sWhereClause <> "" Then
                                    If sWhereClauseOP = "" Then
                                        sWhereClauseOP = "AND"
                                    End If
                                End If

                                If ccstr = "" Then
                                    ccstr = sWhereClause
                                Else
                                    ccstr = ccstr & " " & sWhereClauseOP & " " & sWhereClause
                                End If
                                If ccstr <> "" Then
                                    pSpatialFilter0.WhereClause = ccstr
                                End If
                                ' Object ids are collected first and the search cursor released in
                                ' the Finally, so rows are deleted only after the cursor over the
                                ' same class is closed.
                                pCurB = wFC.Search(pSpatialFilter0, False)
                                pFeature00 = pCurB.NextFeature()

                                oidList = New List(Of Integer)
                                While Not pFeature00 Is Nothing
                                    oidList.Add(pFeature00.OID)
                                    pFeature00 = pCurB.NextFeature()
                                End While

                            Catch ex As Exception

                            Finally
                                If Not (pFeature00 Is Nothing) Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature00)
                                    pFeature00 = Nothing
                                End If
                                If Not pCurB Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCurB)
                                    pCurB = Nothing
                                End If
                            End Try

                            irowcnt = oidList.Count

                            ' Matches are deleted by object id list, e.g. ids 4 and 9 give
                            ' "OBJECTID in (4,9)" when the OID field has that name.
                            If irowcnt > 0 Then
                                ccstr = ""
                                For Each oidval In oidList
                                    If ccstr = "" Then
                                        ccstr = wFC.OIDFieldName & " in (" & oidval
                                    Else
                                        ccstr = ccstr & "," & oidval
                                    End If
                                Next
                                If ccstr <> "" Then
                                    ccstr = ccstr & ")"
                                    pQFTemp2 = New QueryFilter
                                    pQFTemp2.WhereClause = ccstr

                                    pTable = wFC
                                    pTable.DeleteSearchedRows(pQFTemp2)

                                End If
                                wcntT += irowcnt
                            End If

                            pFeature = pFCur.NextFeature

                            ' Exit For here leaves the whole layer loop, not just this While, so a
                            ' cancel stops every remaining layer.
                            If (wcnt Mod irowcntT = 0) Then
                                If Not trackCancel Is Nothing AndAlso Not trackCancel.Continue() Then
                                    GPStErr = True
                                    Exit For
                                End If
                                strmsg = wcntT & " deleted from " & strlayername & " Running through " & wcnt & " of total " & cnt0 & " changed original catchments"

                                If Not pO Is Nothing Then 'Using DSSProcessor 
                                    pO.Message = strmsg
                                ElseIf (ApConfig.AppDebugLevel And 2) = 2 Then
                                    ApConfigGP.ShowMsg(strmsg, messages, ApConfigGP.MsgType.INFO, -1000)
                                End If
                            End If
                            If GPStErr Then Exit While

                        End While

                        If Not pO Is Nothing Then 'Using DSSProcessor 
                            pO.Message = ""
                            pO.Hide()
                        End If
                        totalRowdelete += wcntT
                        strmsg = wcntT & " deleted from " & strlayername & ", Total features deleted=" & _
                                        totalRowdelete & " ds=" & ApConfigBasic.GetDSMsg(t2, -1, 10000000, "0.00", "s") & " total ds=" & _
                                        ApConfigBasic.GetDSMsg(t0, -1, 10000000, "0.00", "s")
                        ApConfigGP.ShowMsg(strmsg, messages, ApConfigGP.MsgType.INFO, -1000)

                        strTmp00 = strTmp00 & vbCrLf & strmsg
                    Catch ex As Exception

                        ApConfigGP.ShowMsg(ex.ToString, messages, ApConfigGP.MsgType.ERR, -649)

                    Finally
                        If Not (pFeature Is Nothing) Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
                            pFeature = Nothing
                        End If
                        If Not pFCur Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                            pFCur = Nothing
                        End If
                    End Try
                    ' Skips the attribute branch and the shared summary below, so a SEARCHBY of 3
                    ' acts as location only, with the field list used inside each spatial filter.
                    GoTo ContinueCLayer

                End If

                ' Attribute mode: all changed HydroIDs are listed once, and each kept field is
                ' tested with IN and joined by OR. For HydroIDs 105 and 106 and fields DrainID and
                ' NextDownID this gives "DrainID in (105,106) or NextDownID in (105,106)",
                ' followed by WHEREOP and WHERECLAUSE when set.
                If (StepSearch And 2) = 2 Then
                    If (oHydroIDFldIdx < 0) Then
                        sMsg = "Opearion on " & pFLayerW.Name & " failed beause the required field HYDROID does not exist in " & pFLayer0.Name
                    Else
                        ' The HydroID list is filled only when empty and persists across layers;
                        ' the copy stage below reads the same list.
                        If lstHydroIDs.Count = 0 Then
                            'get all hydroids of the changed catchments
                            pFCur = pFeatClass0.Search(pQFTemp, False)
                            ' Each changed original catchment contributes its HYDROID, checking
                            ' for cancel before each one.
                            pFeature = pFCur.NextFeature
                            While Not pFeature Is Nothing
                                'checking
                                If Not trackCancel Is Nothing AndAlso Not trackCancel.Continue() Then
                                    GPStErr = True
                                    Exit While
                                End If

                                mycatHydroID = CInt(pFeature.Value(oHydroIDFldIdx))
                                lstHydroIDs.Add(CStr(mycatHydroID))
                                pFeature = pFCur.NextFeature
                            End While
                        End If

                        If lstHydroIDs.Count > 0 Then
                            codestr = ""
                            For Each mycatHydroID In lstHydroIDs
                                If codestr = "" Then
                                    codestr = "(" & mycatHydroID
                                Else
                                    codestr = codestr & "," & mycatHydroID
                                End If
                            Next

                            If codestr <> "" Then
                                codestr = codestr & ")"

                                'Build where
                                ccstr = ""
                                For Each FieldName In alFields
                                    If ccstr = "" Then
                                        ccstr = FieldName & " in " & codestr
                                    Else
                                        ccstr = ccstr & " or " & FieldName & " in " & codestr
                                    End If
                                Next

                                If sWhereClause <> "" Then
                                    If sWhereClauseOP = "" Then
                                        sWhereClauseOP = "AND"
                                    End If
                                    ccstr = ccstr & " " & sWhereClauseOP & " " & sWhereClause
                                End If

                                pQFTemp2 = New QueryFilter
                                pQFTemp2.WhereClause = ccstr
                                ' Entries without a table fall back to their feature class; the
                                ' matching row count is read before DeleteSearchedRows removes
                                ' them.
                                If pTable Is Nothing Then
                                    pTable = wFC
                                End If
                                If Not pTable Is Nothing Then
                                    wcntT = pTable.RowCount(pQFTemp2)
                                    pTable.DeleteSearchedRows(pQFTemp2)
                                End If
                            End If
                        End If
                    End If
                End If

                totalRowdelete += wcntT
                strmsg = wcntT & " deleted from " & strlayername & ", Total features deleted=" & _
                        totalRowdelete & " ds=" & ApConfigBasic.GetDSMsg(t2, -1, 10000000, "0.00", "s") & " total ds=" & _
                        ApConfigBasic.GetDSMsg(t0, -1, 10000000, "0.00", "s")
                'Not to write too much message to the xml
                If (ApConfig.AppDebugLevel And 2) = 2 Then
                    ' The per-layer summary is shown only when debug level bit 2 is set, but it is
                    ' always appended to the running summary.
                    ApConfigGP.ShowMsg(strmsg, messages, ApConfigGP.MsgType.INFO, -1000)
                End If

                strTmp00 = strTmp00 & vbCrLf & strmsg
' Reached by GoTo from the location branch, so a cancel inside that branch also ends the layer
' loop here.
ContinueCLayer:    'Next layer
                If GPStErr Then Exit For

            Next

            ' A cancel skips every later step and jumps to the summary.
            If GPStErr Then GoTo ExitSub

            'delete all features in original that flagged as Changed.
            t2 = DateTime.Now.Ticks
            ' The changed original catchments are deleted only after every related layer has used
            ' them as search geometry or HydroID source.
            pQFTemp = New QueryFilter
            pQFTemp.WhereClause = "ISCHANGED=1"
            pTable = pFeatClass0
            wcntT = pTable.RowCount(pQFTemp)
            totalRowdelete += wcntT
            pTable.DeleteSearchedRows(pQFTemp)
            strmsg = wcntT & " deleted from [" & strWhereClauseLine & "] " & pFeatClass0.AliasName & ", Total features deleted=" & totalRowdelete & " ds=" & ApConfigBasic.GetDSMsg(t2, -1, 10000000, "0.00", "s") & " total ds=" & ApConfigBasic.GetDSMsg(t0, -1, 10000000, "0.00", "s")
            ApConfigGP.ShowMsg(strmsg, messages, ApConfigGP.MsgType.INFO, -1000)

            strTmp00 = strTmp00 & vbCrLf & strmsg

            'copy the changed catchments from the new layer
            t2 = DateTime.Now.Ticks
            ' The changed new catchments are copied one row at a time into the original catchment
            ' class.
            pQFTemp = New QueryFilter
            pQFTemp.WhereClause = "ISCHANGED=1"
            wcntT = 0
            pFCur = pFLayer.Search(pQFTemp, False)
            pFeature = pFCur.NextFeature
            While Not pFeature Is Nothing
                wcntT += 1
                ApConfig.CopyRow2Table(pFeatClass0, pFeature, Nothing, Nothing)
                pFeature = pFCur.NextFeature
            End While
            If Not (pFCur Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
            strmsg = wcntT & " added to [" & strWhereClauseLine & "]" & pFeatClass0.AliasName & _
                      " from [" & strWhereC & "]" & pFLayer.Name & _
                      " ds=" & ApConfigBasic.GetDSMsg(t2, -1, 10000000, "0.00", "s") & _
                      " total ds=" & ApConfigBasic.GetDSMsg(t0, -1, 10000000, "0.00", "s")
            ApConfigGP.ShowMsg(strmsg, messages, ApConfigGP.MsgType.INFO, -1000)
            strTmp00 = strTmp00 & vbCrLf & strmsg

            ' Related source classes are opened from the new catchment layer's workspace by the
            ' same names as the configured layers.
            pFWS1 = CType(pFLayer.FeatureClass, IDataset).Workspace

            totalRowdelete = 0
            ' Copy stage: each new-data entry's target is the map layer in cApLayers with the same
            ' TagName. A source class missing from the new workspace is skipped without error.
            For Each cLayer0 In cApLayersNewData.Values

                'checking
                If Not trackCancel Is Nothing AndAlso Not trackCancel.Continue() Then
                    ' Checked once per layer before any copying for that layer starts.
                    GPStErr = True
                    Exit For
                End If

                Try
                    pFLayerW = cApLayers.GetApLayerByTagName(cLayer0.TagName).pLayer
                    wFC = pFLayerW.FeatureClass

                    Try
                        pFC = pFWS1.OpenFeatureClass(cLayer0.Name)
                    Catch ex As Exception
                        pFC = Nothing
                    End Try

                    wcntT = 0
                    irowcnt = 0

                    If Not pFC Is Nothing Then
                        sFields = Nothing
                        Try
                            Dcollect = cLayer0.GetAdditionalParams("", ";", "=", False)
                            If Integer.TryParse(CStr(Dcollect.GetValueString(STOPRGWFTS, "1")), StepSearch) = False Then
                                StepSearch = 1
                            End If

                            'relationship name
                            Try
                                If (StepSearch And 1) = 1 Then
                                    If (Integer.TryParse(CStr(Dcollect.GetValueString(STOPRGWFLDNAME, "1")), relType) = False) Then
                                        relType = 1
                                    End If

                                End If

                                If (StepSearch And 2) = 2 Then

                                    sFieldsLine = CStr(Dcollect.GetValueString(STOPRGWFIELDSINFO, ""))
                                    If (sFieldsLine <> "") Then
                                        sFields = sFieldsLine.Split(",".ToCharArray())
                                    End If
                                End If

                            Catch ex As Exception

                            End Try

                        Catch ex As Exception

                        End Try

                        alFields = New List(Of String)
                        If (StepSearch And 2) = 2 Then
                            If Not (sFields Is Nothing) Then
                                If sFields.Length > 1 Then
                                    For Each FieldName In sFields
                                        If wFC.Fields.FindField(FieldName) >= 0 Then alFields.Add(FieldName)
                                    Next
                                End If
                            End If
                        End If

                        If (StepSearch And 1) = 1 Then

                            Try

                                ' Progress here is scaled to cnt, the count of changed new
                                ' catchments.
                                If cnt > 1 AndAlso Not pO Is Nothing Then
                                    pO.Hide()
                                    pO.MinRange = 0
                                    pO.MaxRange = cnt
                                    pO.StepValue = irowcntT
                                    pO.Message = "Copy features from [" & strWhereC & "]" & wFC.AliasName
                                    pO.Position = 0
                                    pO.Show()
                                End If

                                'step 1, get
                                pFCur = pFLayer.Search(pQFTemp, False)
                                ' Iterates the changed new catchments; each one's shape drives a
                                ' spatial search on the source class.
                                pFeature = pFCur.NextFeature
                                wcnt = 0
                                While Not pFeature Is Nothing
                                    wcnt += 1

                                    Try

                                        pPoly0 = pFeature.Shape
                                        pSpatialFilter0 = New SpatialFilter
                                        pSpatialFilter0.GeometryField = wFC.ShapeFieldName
                                        pSpatialFilter0.SpatialRel = relType
                                        pSpatialFilter0.Geometry = pPoly0

                                        ' The HydroID field test filters the spatial search;
                                        ' unlike the delete stage, WHERECLAUSE is not applied
                                        ' here.
                                        If oHydroIDFldIdx > 0 AndAlso alFields.Count > 0 Then
                                            mycatHydroID = CInt(pFeature.Value(oHydroIDFldIdx))
                                            ccstr = ""
                                            For Each FieldName In alFields
                                                If ccstr = "" Then
                                                    ccstr = FieldName & "=" & mycatHydroID
                                                Else
                                                    ccstr = ccstr & " or " & FieldName & "=" & mycatHydroID
                                                End If
                                            Next
                                            pSpatialFilter0.WhereClause = ccstr
                                        End If

                                        pCurB = pFC.Search(pSpatialFilter0, False)
                                        pFeature00 = pCurB.NextFeature()

                                        ' Every source feature matched is copied into the target
                                        ' layer's feature class.
                                        While Not pFeature00 Is Nothing
                                            ApConfig.CopyRow2Table(wFC, pFeature00, Nothing, Nothing)
                                            irowcnt += 1
                                            pFeature00 = pCurB.NextFeature()
                                        End While
                                        wcntT += irowcnt
                                    Catch ex As Exception

                                    Finally
                                        If Not pFeature00 Is Nothing Then
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature00)
                                            pFeature00 = Nothing
                                        End If
                                        If Not pCurB Is Nothing Then
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCurB)
                                            pCurB = Nothing
                                        End If
                                    End Try


                                    pFeature = pFCur.NextFeature
                                    If (wcnt Mod irowcntT = 0) Then
                                        If Not trackCancel Is Nothing AndAlso Not trackCancel.Continue() Then
                                            GPStErr = True
                                            ' Exit For leaves the whole new-data loop on cancel.
                                            Exit For
                                        End If
                                        strmsg = wcntT & " copied from [" & strWhereC & "] " & pFC.AliasName & " to [" & strWhereClauseLine & "] " & wFC.AliasName

                                        If Not pO Is Nothing Then 'Using DSSProcessor 
                                            pO.Message = strmsg
                                        ElseIf (ApConfig.AppDebugLevel And 2) = 2 Then
                                            ApConfigGP.ShowMsg(strmsg, messages, ApConfigGP.MsgType.INFO, -1000)
                                        End If
                                    End If
                                    If GPStErr Then Exit While

                                End While
                                If Not pO Is Nothing Then
                                    pO.Hide()
                                    pO.Message = ""
                                End If

                                totalRowdelete += wcntT
                                strmsg = wcntT & " copied from [" & strWhereC & "]" & pFC.AliasName & " to [" & strWhereClauseLine & "]" & wFC.AliasName & " ds=" & ApConfigBasic.GetDSMsg(t2, -1, 10000000, "0.00", "s") & " total ds=" & ApConfigBasic.GetDSMsg(t0, -1, 10000000, "0.00", "s")
                                ApConfigGP.ShowMsg(strmsg, messages, ApConfigGP.MsgType.INFO, -1000)
                                strTmp00 = strTmp00 & vbCrLf & strmsg
                            Catch ex As Exception
                                strTmp00 = strTmp00 & vbCrLf & "-870 " & ex.Message
                                ApConfigGP.ShowMsg(ex.Message, messages, ApConfigGP.MsgType.ERR, -870)
                            Finally
                                If Not (pFeature Is Nothing) Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
                                    pFeature = Nothing
                                End If
                                If Not pFCur Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                                    pFCur = Nothing
                                End If
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                            End Try
                            ' Skips the attribute branch after a location pass, as in the delete
                            ' stage.
                            GoTo ContinueNewLayer
                        End If

                        If (StepSearch And 2) = 2 Then

                            If (oHydroIDFldIdx < 0) Then
                                sMsg = "Operation on " & pFLayerW.Name & " failed beause the required field HYDROID does not exist in " & pFLayer0.Name
                            Else
                                ' Filled from the new layer only if the delete stage never built
                                ' the list; otherwise the original catchments' HydroIDs are
                                ' reused.
                                If lstHydroIDs.Count = 0 Then
                                    'get all hydroids of the changed catchments
                                    pFCur = pFLayer.Search(pQFTemp, False)
                                    pFeature = pFCur.NextFeature
                                    While Not pFeature Is Nothing
                                        mycatHydroID = CInt(pFeature.Value(oHydroIDFldIdx))
                                        lstHydroIDs.Add(CStr(mycatHydroID))
                                        pFeature = pFCur.NextFeature
                                    End While
                                End If

                                If lstHydroIDs.Count > 0 Then
                                    codestr = ""

                                    For Each mycatHydroID In lstHydroIDs
                                        If codestr = "" Then
                                            codestr = "(" & mycatHydroID
                                        Else
                                            codestr = codestr & "," & mycatHydroID
                                        End If
                                    Next

                                    If codestr <> "" Then
                                        codestr = codestr & ")"

                                        'Build where
                                        ccstr = ""
                                        ' Builds "Field in (id,...)" clauses joined by OR, without
                                        ' WHERECLAUSE, and copies every matching source row into
                                        ' the target.
                                        For Each FieldName In alFields
                                            If ccstr = "" Then
                                                ccstr = FieldName & " in " & codestr
                                            Else
                                                ccstr = ccstr & " or " & FieldName & " in " & codestr
                                            End If
                                        Next

                                        pQFTemp2 = New QueryFilter
                                        pQFTemp2.WhereClause = ccstr

                                        pCurB = pFC.Search(pQFTemp2, False)
                                        pFeature00 = pCurB.NextFeature
                                        While Not pFeature00 Is Nothing
                                            ApConfig.CopyRow2Table(wFC, pFeature00, Nothing, Nothing)
                                            wcntT += 1
                                            pFeature00 = pCurB.NextFeature
                                        End While
                                    End If
                                End If
                            End If
                        End If

                        totalRowdelete += wcntT
                        strmsg = wcntT & " copied from " & pFC.AliasName & " to " & wFC.AliasName & " ds=" & ApConfigBasic.GetDSMsg(t2, -1, 10000000, "0.00", "s") & " total ds=" & ApConfigBasic.GetDSMsg(t0, -1, 10000000, "0.00", "s")
                        ApConfigGP.ShowMsg(strmsg, messages, ApConfigGP.MsgType.INFO, -1000)
                        strTmp00 = strTmp00 & vbCrLf & strmsg
                    End If
' Reached after a location pass; errors for one layer are reported with code -706 in the summary,
' and the loop continues with the next layer.
ContinueNewLayer:
                Catch ex As Exception

                    strTmp00 = strTmp00 & vbCrLf & "-706 " & ex.Message
                    ApConfigGP.ShowMsg(ex.Message, messages, ApConfigGP.MsgType.INFO, -1000)
                End Try

                If GPStErr Then Exit For
            Next

        Catch ex As Exception
            sMsg = sMsg & vbCrLf & ex.ToString
            ApConfigGP.ShowMsg(sMsg, messages, ApConfigGP.MsgType.ERR, -1000)
            bResult = False
            GoTo ExitSub

        Finally
            ' The edit operation is closed here on every path, including a cancel and the
            ' ISCHANGED early return, because Finally runs before control leaves.
            If GPStErr Then
                ApConfigGP.ShowMsg("Operation Cancelled.", messages, ApConfigGP.MsgType.INFO, -1000)
            End If

            If Not (pFeature Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            If Not (pFCur Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If

            If Not (pWorkspace Is Nothing) AndAlso Not (pGPUt Is Nothing) Then
                pGPUt.StopEditOperation(CType(pWorkspace, IWorkspaceEdit), "UpdateVectorData")
            End If

            GC.Collect()
            GC.WaitForPendingFinalizers()
            ' Debug level bit 1 logs the total run time measured from t0.
            If (ApConfig.AppDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("UpdateVectorData", False, t0)
            End If
        End Try

' Bit 2 shows the accumulated summary. Only the outer exception handler sets a False result, so a
' cancel or a layer-level error still returns True.
ExitSub:

        If (ApConfig.AppDebugLevel And 2) = 2 Then
            ApConfigGP.ShowMsg(strTmp00, messages, ApConfigGP.MsgType.INFO, -1000)
        End If


        UpdateVectorDataOld = bResult
        Exit Function
    End Function


End Class

#End Region
