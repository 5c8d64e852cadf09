' Adds a geoprocessing tool that imports time series from a DSS file into a time series table,
' using Arc Hydro layer configuration to resolve the input and output datasets. ParameterInfo
' builds six parameters and records where each sits in the array. Validate and UpdateParameters
' then fill the time series type choice list from the variable definition table and describe the
' output table's fields. Execute pairs the parameter values with configured layers, reads a
' variable mapping from the configuration XML, hands everything to ArcHydroOp.ImportFromDSS and
' sets the derived completion flag. ParameterInfo must run before the other members, because it
' creates m_gpUtilities and sets the index fields they read.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports System.Linq
Imports System.Xml
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr


Public Class AHImportFromDSS
    Implements IGPFunction2


#Region "class var"
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    ''' <summary>
    ''' File name returned by MetadataFile for the tool's metadata.
    ''' </summary>
    Private m_metaDataFile As String = "ImportFromDSS_archydro.xml"
    ''' <summary>
    ''' Returned through the Integer HelpContext property, and 60060302 fits in an Integer, so the
    ''' narrowing conversion keeps the value.
    ''' </summary>
    Private m_helpContextID As Long = 60060302
    ''' <summary>
    ''' Full path of ArcHydroTools.xml, set only when no program manager is found in the map and the
    ''' configuration is loaded from the application path.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager is found in the map. Otherwise it keeps its earlier value,
    ''' which is Nothing on a new instance.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr
    ''' <summary>
    ''' Passed into GetProgMgrInMap and replaced by the node name that loadXML returns when the
    ''' configuration is loaded from file.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of each parameter in the array built by ParameterInfo (0 to 5). They all read 0
    ''' until ParameterInfo runs, so UpdateParameters and Execute depend on it having been called.
    ''' </summary>
    Private m_tsLayerIndex As Integer
    Private m_tsTableIndex As Integer
    Private m_tsTypeTableIndex As Integer
    Private m_tsTypeIDIndex As Integer
    Private m_dssFileIndex As Integer
    Private m_outputCompleteIndex As Integer
#End Region


#Region "GP Fucntion Constructors"

    Public Sub New()

        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

    End Sub

#End Region

#Region "IGPFunction Members"
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name

        Get
            Return "ImportFromDSS"

        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName

        Get
            Return "Import from DSS"

        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName

        Get
            ' The lookup key must match the string returned by Name, or the factory will not
            ' resolve this tool.
            Return CType(New AHGPFunctionFactory, IGPFunctionFactory).GetFunctionName("ImportFromDSS")

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer

        ' No custom renderer is supplied for any parameter.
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

        ' No license check is made, so the tool is always available.
        Return True

    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile

        Get
            Return m_metaDataFile

        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction2.DialogCLSID

        Get

            ' Returning Nothing leaves the geoprocessing framework to use its default dialog.
            Return Nothing
        End Get
    End Property

    'Functionality that defines parameters, validation, internal schema, and the result of a successful execute (all optional).
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction2.ParameterInfo

        Get

            ' A new parameter array is built on every call, while m_gpUtilities is created only
            ' once. If an exception occurs, it is logged and the property falls through to return
            ' Nothing.
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If
                ' The map's program manager is tried first. Only when none exists is a new manager
                ' created and the configuration loaded from ArcHydroTools.xml in the application
                ' folder.
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.loadXML(m_ahdName)

                Else
                    ' The project name comes from the map's element name. Later GetApLayer calls
                    ' use it to pick layer settings for this map.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pOutArr As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim tmpParam As IGPParameterEdit3
                Dim tmpParam2 As IGPParameterEdit3

                Dim tmpApLayer As ApLayer
                Dim tmpMsg As String

                tmpParam = New GPParameter
                tmpParam2 = New GPParameter

                'Add input time series features  
                tmpApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSLAYER", tmpMsg, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                ' The TSLAYER configuration entry supplies the parameter's defaults. The input
                ' parameters pass an empty string as the first argument, while the output
                ' parameter below passes the lookup's tmpMsg.
                tmpParam = GetGPParameterFromApLayer("", tmpApLayer, "in_timeseries_features", esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pOutArr.Add(tmpParam)
                ' Each index is set right after its Add, so it equals the parameter's position. If
                ' you reorder the Adds, change the index values with them.
                m_tsLayerIndex = 0

                'Add input variable definition table 
                tmpApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "VariableDefinition", tmpMsg, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                tmpParam = GetGPParameterFromApLayer("", tmpApLayer, "in_variabledefinition_table", esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pOutArr.Add(tmpParam)
                m_tsTypeTableIndex = 1

                'Add input tstype_id 
                tmpParam = GetGPParameterStringDomain(ReturnStringDomain({""}), "", "tstype_id", "Time Series Type ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pOutArr.Add(tmpParam)
                m_tsTypeIDIndex = 2

                'Add input dss 
                Dim fileDomain As IGPFileDomain = New GPFileDomain
                ' Restricts the file picker to the dss extension.
                fileDomain.AddType("dss")
                tmpParam = GetGPParameterFile(fileDomain, "", "dssfile_for_import", "DSS File for Import", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pOutArr.Add(tmpParam)
                m_dssFileIndex = 3

                'Add output time series table 
                tmpApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", tmpMsg, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                tmpParam2 = GetGPParameterFromApLayer(tmpMsg, tmpApLayer, "out_timeseries_table", esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pOutArr.Add(tmpParam2)
                m_tsTableIndex = 4

                'Add output parameter out_complete
                tmpParam2 = GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeDerived)
                ' Derived boolean that starts at False. Execute sets it to True or False depending
                ' on whether the import reported an error.
                pOutArr.Add(tmpParam2)
                m_outputCompleteIndex = 5

                Return pOutArr

            Catch ex As Exception
                Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs after both success and failure, forcing collection and waiting for
                ' finalizers so that COM objects created during the layer lookups are finalized
                ' before the dialog continues.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

         End Get
    End Property


    'Functionality invoked when the tool dialog or command line executor requires validation. 
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate

        Try

            ' The first call builds the parameter definitions. This also creates m_gpUtilities,
            ' which InternalValidate and UpdateParameters need.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' UpdateParameters overwrites m_parameters with the current values. From then on,
            ' InternalValidate receives those values as the parameter definitions.
            If (updateValues) Then
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim validateMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Call UpdateMessages(paramvalues, envMgr, validateMsgs)
            Return validateMsgs

        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' On an exception, returns a fresh message set holding one error with code 2, so the
            ' caller still gets a messages object.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function


    'Provides a means of updating all or some parameters' properties based on the values of other parameters.
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

        Dim pCursor As ICursor = Nothing

        Try

            ' The type ID domain is rebuilt only when the variable definition table parameter has
            ' not yet been validated, which spares a full table scan on every validation pass.
            Dim pParam As IGPParameter = paramvalues.Element(m_tsTypeTableIndex)
            Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            If pParam.HasBeenValidated = False Then

                Dim pParam2 As IGPParameterEdit3 = paramvalues.Element(m_tsTypeIDIndex)
                Dim pGPValue2 As IGPValue = m_gpUtilities.UnpackGPValue(pParam2)
                Dim codedValDomain As IGPCodedValueDomain = New GPCodedValueDomain
                Try
                    Dim pTable2 As ITable
                    Dim pQueryFilter As IQueryFilter = Nothing
                    ' Any query filter decoded here is not applied, because the search below
                    ' passes Nothing and reads every row.
                    m_gpUtilities.DecodeTableView(pGPValue, pTable2, pQueryFilter)

                    If Not (pTable2 Is Nothing) Then

                        Dim varnameFldIndex As Integer
                        Dim hydroidFldIndex As Integer
                        Dim varnameValue As Object
                        Dim hydroidValue As Object
                        Dim pRow2 As IRow

                        varnameFldIndex = pTable2.FindField("VARNAME")
                        hydroidFldIndex = pTable2.FindField("HYDROID")

                        ' Both fields must exist (FindField returns -1 when one is missing).
                        ' Otherwise no codes are added, and the type ID keeps its current domain.
                        If hydroidFldIndex >= 0 And varnameFldIndex >= 0 Then

                            pCursor = pTable2.Search(Nothing, False)
                            pRow2 = pCursor.NextRow
                            Do Until (pRow2 Is Nothing)

                                varnameValue = pRow2.Value(varnameFldIndex)
                                hydroidValue = pRow2.Value(hydroidFldIndex)
                                ' Rows with a null in either field are skipped. For example,
                                ' HydroID 12 with VARNAME Flow adds the code "12", shown as
                                ' "12-Flow".
                                If Not (IsDBNull(varnameValue)) And Not (IsDBNull(hydroidValue)) Then
                                    Call codedValDomain.AddStringCode(hydroidValue, (hydroidValue & "-" & varnameValue))
                                End If

                                pRow2 = pCursor.NextRow
                            Loop

                        End If

                    End If

                    ' The cursor is released here on the normal path. The Finally block checks
                    ' again, so it is released only once.
                    If Not (pCursor Is Nothing) Then
                        Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If

                Catch ex2 As Exception

                End Try

                ' Any exception inside the inner Try is swallowed, and codes added before it still
                ' count. When there is at least one code, the domain is replaced and the value is
                ' reset to the first code, so any earlier choice is overwritten whenever the table
                ' is revalidated.
                If (codedValDomain.CodeCount > 0) Then

                    pParam2.Domain = codedValDomain
                    pGPValue2.SetAsText(codedValDomain.Value(0).GetAsText)
                    m_gpUtilities.PackGPValue(pGPValue2, pParam2)

                End If
            End If

            m_parameters = paramvalues

            'Get field name for tables so that other GP tools will know the old
            ' name from the output parameter of this tool
            Dim pLayers As ApLayers = New ApLayers
            ' Builds a TSTABLE description with the same five field tags that Execute uses.
            ' UpdateGPParameterWithFields can then attach those fields to the output parameter for
            ' downstream tools.
            Dim tsTable As ApLayer = pLayers.Create("TSTABLE", False)
            Dim tmpField As ApField
            Dim tmpFields As ApFields = tsTable.Fields

            tmpField = tmpFields.Create("FEATUREID", 3)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("VARID", 3)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("TSTIME", 3)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("TSTIME_DBL", 3)
            tmpFields.Add(tmpField, tmpField.TagName)
            tmpField = tmpFields.Create("TSVALUE", 3)
            tmpFields.Add(tmpField, tmpField.TagName)
            pLayers.Add(tsTable, tsTable.TagName)

            Dim pOutParam As IGPParameter
            pOutParam = paramvalues.Element(m_tsTableIndex)
            ' Field information is attached only once an output table value has been entered.
            If Not (m_gpUtilities.UnpackGPValue(pOutParam).IsEmpty) Then
                UpdateGPParameterWithFields(pOutParam, tsTable, GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, tsTable.TagName, "", True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing))
            End If

            ' The Finally block still runs after this Return and releases any cursor left open by
            ' an exception.
            Return

        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Return
        Finally
            If Not (pCursor Is Nothing) Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

    End Sub

    'Called after returning from the internal validate function.
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages

        Try

            If (Messages.IsError) Then

            End If

        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    'Executes the geoprocessing function, given an array of values.
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute

        Try

            ' ParameterInfo creates m_gpUtilities and sets the parameter indices used below.
            If m_gpUtilities Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            ' The program manager and project name are resolved again here, so Execute uses the
            ' current map's configuration even if ParameterInfo ran earlier.
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.loadXML(m_ahdName)

            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

            End If

            ' The configured debug level is passed straight through to ArcHydroOp.ImportFromDSS.
            Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel

            Dim tsLayerGPVal As IGPValue 
            Dim pParam As IGPParameter = paramvalues.Element(m_tsLayerIndex)
            tsLayerGPVal = m_gpUtilities.UnpackGPValue(pParam)
            Dim tsTableGPVal As IGPValue
            Dim tsTablePar As IGPParameter = paramvalues.Element(m_tsTableIndex)
            tsTableGPVal = m_gpUtilities.UnpackGPValue(tsTablePar)

            Dim varDefTableGPVal As IGPValue
            Dim varDefTablePar As IGPParameter = paramvalues.Element(m_tsTypeTableIndex)
            varDefTableGPVal = m_gpUtilities.UnpackGPValue(varDefTablePar)

            Dim tstypeGPVal As IGPValue
            Dim tstypePar As IGPParameter = paramvalues.Element(m_tsTypeIDIndex)
            tstypeGPVal = m_gpUtilities.UnpackGPValue(tstypePar)

            Dim dssFileGPVal As IGPValue
            Dim dssFilePar As IGPParameter = paramvalues.Element(m_dssFileIndex)
            dssFileGPVal = m_gpUtilities.UnpackGPValue(dssFilePar)

            Dim tmpMessage As String 
            Dim tmpWarning As String

            ' Maps each ApLayer tag to the GP value the user supplied, so
            ' GetApLayersByGPValueCollection can pair configured layers with actual datasets.
            ' Hashtable.Add rejects duplicate keys, so every tag added must be distinct.
            Dim hashApLayersGPVals As New Hashtable
            Dim pLayers As ApLayers = New ApLayers
            Dim tmpApLayer As ApLayer

            tmpApLayer = pLayers.Create("TSLAYER", True)
            Dim tmpApFlds As ApFields = tmpApLayer.Fields
            Dim tmpApFld As ApField
            tmpApFld = tmpApFlds.Create("NAME", 2)
            tmpApFlds.Add(tmpApFld, tmpApFld.TagName)
            tmpApFld = tmpApFlds.Create("HYDROID", 1)
            tmpApFlds.Add(tmpApFld, tmpApFld.TagName)
            pLayers.Add(tmpApLayer, tmpApLayer.TagName)
            hashApLayersGPVals.Add(tmpApLayer.TagName, tsLayerGPVal)

            tmpApLayer = pLayers.Create("VariableDefinition", True)
            tmpApFlds = tmpApLayer.Fields
            tmpApFld = tmpApFlds.Create("HYDROID", 1)
            tmpApFlds.Add(tmpApFld, tmpApFld.TagName)
            tmpApFld = tmpApFlds.Create("VARNAME", 1)
            tmpApFlds.Add(tmpApFld, tmpApFld.TagName)
            pLayers.Add(tmpApLayer, tmpApLayer.TagName)
            hashApLayersGPVals.Add(tmpApLayer.TagName, varDefTableGPVal)

            ' Unlike the two inputs, TSTABLE is declared as a table with the ApCreateTable
            ' creation mode. Its five field tags match those described in UpdateParameters.
            tmpApLayer = pLayers.Create("TSTABLE", False, ApLayer.ApLayerType.ApTable, ApLayer.ApLayerCreation.ApCreateTable)
            tmpApFlds = tmpApLayer.Fields
            tmpApFld = tmpApFlds.Create("FEATUREID", 3)
            tmpApFlds.Add(tmpApFld, tmpApFld.TagName)
            tmpApFld = tmpApFlds.Create("VARID", 3)
            tmpApFlds.Add(tmpApFld, tmpApFld.TagName)
            tmpApFld = tmpApFlds.Create("TSTIME", 3)
            tmpApFlds.Add(tmpApFld, tmpApFld.TagName)
            tmpApFld = tmpApFlds.Create("TSTIME_DBL", 3)
            tmpApFlds.Add(tmpApFld, tmpApFld.TagName)
            tmpApFld = tmpApFlds.Create("TSVALUE", 3)
            tmpApFlds.Add(tmpApFld, tmpApFld.TagName)
            pLayers.Add(tmpApLayer, tmpApLayer.TagName)
            hashApLayersGPVals.Add(tmpApLayer.TagName, tsTableGPVal)

            Dim pSpatialRef As ISpatialReference = Nothing
            ' A non-empty tmpMessage from the lookup stops the tool with an error before anything
            ' is imported. tmpMessage is therefore empty when the import call below reuses it.
            Dim outTableApLayers As ApLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, hashApLayersGPVals, tmpMessage, pSpatialRef, tmpWarning, False)
            If tmpMessage <> "" Then
                message.AddError(2, tmpMessage)
                Return
            End If

            ' The warning text is trimmed and upper-cased before comparison. When the NAME field
            ' is missing on TSLAYER, only a warning is added, and execution continues to the
            ' import.
            If Trim(UCase(tmpWarning)) = "NAME DOES NOT EXIST FOR TSLAYER!" Then
                message.AddWarning(tmpWarning & " Using HydroID field instead.")
            End If

            Dim hashAHVarDef As New Hashtable
            Dim hashVarDefToGPVal As New Hashtable
            ' Each child of the AHVariables node adds its first attribute as a key and its second
            ' as a value, both upper-cased. For example, attributes "flow" and "q" give key FLOW
            ' and value Q. Keys that differ only in case collide, and Hashtable.Add then throws
            ' into the Catch below, as does a missing node.
            Dim pAHVarDefNodeCol As XmlNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "DSSExportImport", "AHVariables", "", "")
            Dim subpNode As XmlNode
            Dim i As Integer

            For i = 0 To pAHVarDefNodeCol.ChildNodes.Count - 1
                subpNode = pAHVarDefNodeCol.ChildNodes.Item(i)
                hashAHVarDef.Add(subpNode.Attributes.Item(0).Value.ToUpper, subpNode.Attributes.Item(1).Value.ToUpper)
            Next

            ' The import receives the resolved layers, the DSS path, the chosen type ID code (a
            ' HydroID from the domain built in UpdateParameters) and the variable mapping. It
            ' reports failure by returning text in tmpMessage.
            ArcHydroOp.ImportFromDSS(outTableApLayers, dssFileGPVal.GetAsText, tstypeGPVal.GetAsText, hashAHVarDef, debugLevel, trackcancel, message, tmpMessage)

            Dim outputCompleteGPParam As IGPParameter
            outputCompleteGPParam = paramvalues.Element(m_outputCompleteIndex)
            ' The completion flag mirrors tmpMessage: "False" with an error when the import
            ' returned text, otherwise "True".
            If (tmpMessage <> "") Then
                outputCompleteGPParam.Value.SetAsText("False")
                message.AddError(2, tmpMessage)
            Else 
                outputCompleteGPParam.Value.SetAsText("True")
            End If
            

        Catch ex As Exception
            ' If an exception occurs, the completion flag is not set and keeps its default. The
            ' full exception text is logged and reported as error code 2.
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        End Try

    End Sub

#End Region

#Region "IGPFunction explicit implementation"
    ''' <summary>
    ''' These private members have no Implements clause, so no interface is bound to them. Each one
    ''' forwards to, or mirrors, the matching public member and can be reached only from inside the
    ''' class.
    ''' </summary>
    Private Function GetRender(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return ParameterInfo
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return DialogCLSID
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String
        Get
            Return DisplayName
        End Get
    End Property

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return FullName
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer
        Get
            Return HelpContext
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String
        Get
            Return HelpFile
        End Get
    End Property

    Private Function IGPFunction_IsLicensed() As Boolean
        Return IsLicensed()
    End Function

    Private ReadOnly Property IGPFunction_MetadataFile() As String
        Get
            Return MetadataFile
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String
        Get
            Return Name
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region

End Class
