Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework

Imports ESRI.PRIREFEN.ApHydro


''' <summary>
''' The first three values are the COM class, interface and event identifiers that ComClass
''' registers; ProgId is the name by which COM clients create the tool.
''' </summary>
<ComClass("63f58d55-5a8a-4806-a7d4-fc71f2f48173", "62b193e6-7e54-4b4f-94ad-009946d133c9", "66024dfc-59bb-475b-bd19-b0b1c2f4270b"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHNextDownID")> _
Public Class AHNextDownID
    Implements IGPFunction
    Dim m_metaDataFile As String = "FindNextDownstreamLine_archydro.xml"
    ''' <summary>
    ''' Stored as Long, but HelpContext narrows it with CInt, so it must stay within the Int32
    ''' range.
    ''' </summary>
    Dim m_helpContextID As Long = 60020002
    Dim m_gpUtilities As IGPUtilities
    Dim m_geoProcessor As Geoprocessor = New Geoprocessor
    Dim m_apProgMgr As ApFramework9.ApProgWorkMgr
    Dim m_configNodeName As String
    Dim m_ahdName As String
    Dim m_ahProjName As String
    Dim m_parameters As IArray

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "FindNextDownstreamLine"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Find Next Downstream Line"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                'Set the progress dialog message
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' When the map supplies no progress manager, the configuration is loaded from
                ' ArcHydroTools.xml under the application path, and m_ahProjName keeps whatever
                ' value it had before.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name is taken from the active map only when a progress manager
                    ' already exists in the map.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                ' Parameter order is fixed: Validate and Execute read index 0 as the input lines
                ' and index 1 as the derived output, so any reordering here must be made there
                ' too.
                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                'get hydro_net
                Dim pLyr_in As ApFramework9.ApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", Nothing, True)
                Dim pParam1 As IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pLyr_in, "in_line_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pParam1)
                'out_featureclass
                Dim pParam2 As IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                parameters.Add(pParam2)

                Return parameters
            Catch ex As Exception
                ' Any failure while building the parameters makes the property return Nothing
                ' rather than raising.
                ParameterInfo = Nothing
            Finally
                ' The Finally block forces a full collection on every access, including successful
                ' ones.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramValues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            '==============================================================
            'Note Do not enforce any gp specific rules here.  
            'This function is shared by both the geoprocessing function and 
            'ArcGIS user interface.  For example, do not set default output here.
            'Do enforce minimum/maximum values, minimum/maximum list items etc.
            '=============================================================
            If m_parameters Is Nothing Then
                ' ParameterInfo also creates m_gpUtilities, which InternalValidate on the next
                ' line needs.
                m_parameters = ParameterInfo
            End If
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramValues, updateValues, True, envMgr)

            Dim boolErrorsInMessage As Boolean
            Dim sMessage As String = Nothing
            ' Only the first message is inspected; if it is an error, the input is replaced by the
            ' configured "Line" layer and then validated again.
            Dim emessage As IGPMessage = gpMessages.GetMessage(0)
            If emessage.IsError Then
                Dim GPParam As IGPParameter = paramValues.Element(0)
                Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(GPParam)

                Dim pHydroNet_Out As ApFramework9.ApLayer = ApConfigGPNoAHD.GetApLayer( _
                    m_apProgMgr, m_configNodeName, m_ahProjName, "Line", sMessage, True)
                'setting the gpvalue based on layer
                Dim pNewValue As IGPValue = ApConfigGPNoAHD.GPValueFromApLayer( _
                    sMessage, pHydroNet_Out, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pNewValue, GPParam)
                'Set return value if errors occur
                boolErrorsInMessage = True
            End If
            'we can use gp utility to validate the input, based on the required input
            'this will validate the schema lock, data type etc. Based on the 
            'gp parameter defined. If you want other schema requirement, add
            'the check yourself.
            'update the message after the input is updated.
            If boolErrorsInMessage = True Then
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramValues, updateValues, True, envMgr)
            End If

            ' Schema changes are only made when no message reaches error severity.
            If (gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError) Then
                'do everything you ware doing here.
                Dim GPParam As IGPParameter = paramValues.Element(0)
                Dim ogpValue As IGPValue = m_gpUtilities.UnpackGPValue(GPParam)
                ' The value is cloned so that adding a field edits a copy, which is then packed
                ' back into the parameter.
                Dim pClone As IClone = ogpValue
                Dim gpValue As IGPValue = pClone.Clone

                Dim inputDETable As IDETable
                Dim pHydroNet_Out As ApFramework9.ApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, _
                                  m_configNodeName, m_ahProjName, "Line", sMessage, True)
                Dim pAHFld As ApFramework9.ApField = pHydroNet_Out.Fields.GetApFieldByTagName("NEXTDOWNID")

                'Get the Inputelement from gp value.
                inputDETable = m_gpUtilities.DecodeDETable(gpValue)
                'just compare the schema.

                If Not inputDETable Is Nothing Then
                    'check existence of the fields
                    Dim pField As IField = m_gpUtilities.FindField(gpValue, pAHFld.Name)
                    ' When NEXTDOWNID is absent, it is added only to the in-memory table
                    ' description, so the output schema already shows the field that Execute will
                    ' create.
                    If pField Is Nothing Then
                        'if a field is missing, we add it to the input element info table
                        Dim fields As IFieldsEdit = inputDETable.Fields

                        Dim val As IFieldEdit = New Field
                        val.Name_2 = pAHFld.Name
                        val.Type_2 = pAHFld.FieldType
                        fields.AddField(val)
                        inputDETable.Fields = fields
                    End If

                    'set the output
                    m_gpUtilities.PackGPValue(gpValue, GPParam)
                    ' The parameter is read again after packing, so the output is derived from the
                    ' updated input.
                    GPParam = paramValues.Element(0)
                    Dim outgpParamvalue As IGPParameter = paramValues.Element(1)

                    ' The output table description at index 1 is built from the input at index 0.
                    ApConfigGPNoAHD.UpdateOutputDETableWithInput(GPParam, outgpParamvalue)

                End If

            End If

            Return gpMessages
        Catch ex As Exception
            ' Any exception is returned to the framework as an error message.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Validate = errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramValues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim gpMessages As IGPMessages
        Dim boolErrorsInMessage As Boolean
        Dim GPParam As IGPParameter
        Dim sInputMessage As String = Nothing
        Dim sMessage As String = Nothing

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Use the in-line validate function to verify user inputs.
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramValues, False, False, envMgr)

            ' Only an exact error severity sets the flag here; the first-message check below can
            ' also set it.
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                boolErrorsInMessage = True
            End If

            'we can use gp utility to validate the input, based on the required input
            'this will validate the schema lock, data type etc. Based on the 
            'gp parameter defined. If you want other schema requirement, add
            'the check yourself.
            'update the message after the input is updated.
            Dim eMessage As IGPMessage = gpMessages.GetMessage(0)
            ' A first message that is an error triggers the same fallback as Validate: the input
            ' is replaced by the configured "Line" layer.
            If eMessage.IsError Then
                GPParam = paramValues.Element(0)
                Dim inValue As IGPValue = m_gpUtilities.UnpackGPValue(GPParam)

                Dim pHydroNet As ApFramework9.ApLayer = ApConfigGPNoAHD.GetApLayer( _
                    m_apProgMgr, m_configNodeName, m_ahProjName, "Line", sInputMessage, True)
                'setting the gpvalue based on layer
                Dim pNewValue As IGPValue = ApConfigGPNoAHD.GPValueFromApLayer( _
                    sInputMessage, pHydroNet, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pNewValue, GPParam)
                'Set return value if errors occur
                boolErrorsInMessage = True
            End If
            'update the message after the input is updated.
            If boolErrorsInMessage = True Then
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramValues, False, False, envMgr)
            End If
            'reset back to false
            boolErrorsInMessage = False
            'In case errors are still found after using validate, add the error 
            'to the gp message
            eMessage = gpMessages.GetMessage(0)
            If eMessage.IsError Then
                message.AddError(2, "in_line_features not defined properly.")
                boolErrorsInMessage = True
            End If
            'Important to return result in a friendly fashion if invalid values / schema locks
            'are found.  This avoids gp error messages and maintains a healthy script.
            If boolErrorsInMessage Then
                ' The tool returns quietly here after recording the error, so a script calling it
                ' does not fail with an exception.
                Exit Sub
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Get parameter value for layers
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'hydro_net
            GPParam = paramValues.Element(0)
            Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(GPParam)

            'Set the progress dialog message
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'add ApLayers now.
            Dim dHashLayers As New Hashtable
            Dim pLayers As New ApFramework9.ApLayers
            Dim pInputLayer As ApFramework9.ApLayer
            ' The tag name "Line" ties this definition to the lookups by tag name further down.
            pInputLayer = pLayers.Create("Line", True, ApFramework9.ApLayerType.Dataset, ApFramework9.ApLayerCreation.NotCreated, _
               Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "")

            Dim pFlds As ApFramework9.ApFields = pInputLayer.Fields
            Dim pFld As ApFramework9.ApField

            ' HYDROID, FROMNODE and TONODE must already exist on the input.
            pFld = pFlds.Create("HYDROID", ApFramework9.ApFieldMustExist.Must, esriFieldType.esriFieldTypeString)
            pFlds.Add(pFld, pFld.TagName)
            pFld = pFlds.Create("FROMNODE", ApFramework9.ApFieldMustExist.Must, esriFieldType.esriFieldTypeString)
            pFlds.Add(pFld, pFld.TagName)
            pFld = pFlds.Create("TONODE", ApFramework9.ApFieldMustExist.Must, esriFieldType.esriFieldTypeString)
            pFlds.Add(pFld, pFld.TagName)
            ' NEXTDOWNID may be missing; in that case it is created below.
            pFld = pFlds.Create("NEXTDOWNID", ApFramework9.ApFieldMustExist.Must_NotCreated, esriFieldType.esriFieldTypeString)
            pFlds.Add(pFld, pFld.TagName)

            'update the apFlds to the layer
            pLayers.Add(pInputLayer, pInputLayer.TagName)

            'get the value based on the layer
            dHashLayers.Add(pInputLayer.TagName, gpValue)

            'get the value from the layer, no layer will be openned until now.
            Dim outputApLayers As ApFramework9.ApLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, _
                dHashLayers, sMessage, Nothing)
            'if error occur, put the error message to the GP error
            If sMessage <> "" Then
                message.AddError(2, sMessage)
                Return
            End If
            'get IFeatureClass from apLayer
            'first get the aplayer based on the tagname
            Dim pInputAHLayer As ApFramework9.ApLayer = outputApLayers.GetApLayerByTagName("Line")
            Dim pFeatureLayer As IFeatureLayer = pInputAHLayer.pLayer
            Dim pFClass As IFeatureClass = pFeatureLayer.FeatureClass
            Dim pFromNode As ApFramework9.ApField = pInputAHLayer.Fields.GetApFieldByTagName("FROMNODE")
            ' FindField returns -1 for a missing field; that value is checked below.
            Dim nFromNodeIndx As Long = pFClass.FindField(pFromNode.Name)
            Dim pToNode As ApFramework9.ApField = pInputAHLayer.Fields.GetApFieldByTagName("TONODE")
            Dim nToNodeIndx As Long = pFClass.FindField(pToNode.Name)
            Dim pID As ApFramework9.ApField = pInputAHLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim nIDIndx As Long = pFClass.FindField(pID.Name)

            Dim pNextDown As ApFramework9.ApField = pInputAHLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
            Dim nNextDownIndx As Long = pFClass.FindField(pNextDown.Name)

            ' All three required fields are checked before exiting, so every missing field is
            ' reported in one run.
            If nFromNodeIndx = -1 Then
                message.AddError(2, pFromNode.Name & " field missing")
                boolErrorsInMessage = True
            End If
            If nToNodeIndx = -1 Then
                message.AddError(2, pToNode.Name & " field missing")
                boolErrorsInMessage = True
            End If
            If nIDIndx = -1 Then
                message.AddError(2, pID.Name & " field missing")

                boolErrorsInMessage = True
            End If
            If boolErrorsInMessage = True Then
                Exit Sub
            End If
            'if not find, we need the add this field to the layer
            If nNextDownIndx = -1 Then
                'the NextDownID field is not created, let's try to create it.
                If Not ApConfigGPNoAHD.AddFieldGP(pInputAHLayer, "NEXTDOWNID", sMessage) Then
                    message.AddError(2, sMessage)
                    Return
                End If
            End If

            'get the file geodatabase
            Dim pDs As IDataset = pFClass
            Dim pWS As IWorkspace = pDs.Workspace
            Dim pOutputTable As ITable = Nothing
            'check whether _FS is there
            Try
                ' Open failures are ignored; a Nothing table means the companion table has to be
                ' created.
                pOutputTable = m_gpUtilities.OpenTableFromString(pWS.PathName & "\" & _
                        pInputAHLayer.Name & "_FS")
            Catch ex As Exception
            End Try

            If pOutputTable Is Nothing Then
                If Not ApConfigGPNoAHD.CreateTableGP(pWS.PathName, pInputAHLayer.Name & "_FS", sMessage) Then
                    message.AddError(2, sMessage)
                    Return
                End If

                'Now we will add FEATUREID, and NEXTDOWNID to the _FS table
                Dim pFeatureIDFld As ApFramework9.ApField = New ApFramework9.ApField
                With pFeatureIDFld
                    .Name = "FEATUREID"
                    .TagName = "FEATUREID"
                    .FieldType = esriFieldType.esriFieldTypeInteger
                End With

                If Not ApConfigGPNoAHD.AddFieldGP(pWS.PathName & "\" & _
                     pInputAHLayer.Name & "_FS", pFeatureIDFld, sMessage) Then
                    message.AddError(2, sMessage)
                    Return
                End If

                ' NEXTDOWNID in the companion table uses the same field definition as in the line
                ' layer.
                If Not ApConfigGPNoAHD.AddFieldGP(pWS.PathName & "\" & _
                     pInputAHLayer.Name & "_FS", pNextDown, sMessage) Then
                    message.AddError(2, sMessage)
                    Return
                End If
                Try
                    ' The table is reopened after its fields are added; if this fails,
                    ' pOutputTable stays Nothing when it is passed on.
                    pOutputTable = m_gpUtilities.OpenTableFromString(pWS.PathName & "\" & _
                           pInputAHLayer.Name & "_FS")
                Catch ex As Exception
                End Try
            End If

            ' A False return is reported with the message that FindNextDownID sets.
            If Not ArcHydroOp.FindNextDownID(pFClass, pOutputTable, pFromNode.Name, pToNode.Name, pID.Name, pNextDown.Name, "FEATUREID", trackcancel, sMessage) Then
                message.AddError(2, sMessage)
                Exit Sub
            End If

        Catch ex As Exception
            ' The full exception text, including the stack trace, goes to the tool messages.
            message.AddError(2, ex.ToString)
            Return
        End Try
        Return
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim gpfunFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' This name must match the one returned by Name for the factory to resolve the tool.
            Return DirectCast(gpfunFactory.GetFunctionName("FindNextDownstreamLine"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Nothing leaves rendering of the output to the default.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed in every case.
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Nothing makes the tool use the standard geoprocessing dialog.
            Return Nothing
        End Get
    End Property

End Class
