' Defines a geoprocessing tool that writes a river order number into an integer field of a stream
' table linked by HydroID and NextDownID. The host reads ParameterInfo to get five parameters,
' calls Validate while the user edits them, and then calls Execute. Validate routes through
' UpdateParameters, which stores the latest parameter values in m_parameters; Execute reads some
' inputs from that shared array. Execute checks the required fields, adds the order field when
' needed, and passes the table, an optional flow split table and the chosen order type to
' ApConfigGP.AssignRiverOrder.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApHydro.ApHydroGP
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS.Framework

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Display

Public Class AHAssignRiverOrder
    Implements IGPFunction2

    ''' <summary>
    ''' The metadata file name and help context id are returned unchanged by MetadataFile and
    ''' HelpContext.
    ''' </summary>
    Private m_metaDataFile As String = "AssignRiverOrder_archydro.xml"
    Private m_helpContextID As Long = 60020013
    Private m_gpUtilities As IGPUtilities2 = New GPUtilities
    Private m_parameters As IArray
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    Private m_configNodeName As String



    ''' <summary>
    ''' Positions of each parameter in the array built by ParameterInfo. Execute and
    ''' UpdateParameters use them to index paramvalues, so they must match the order in which
    ''' parameters are added there: 0 input table, 1 order field, 2 order type, 3 flow split table,
    ''' 4 output.
    ''' </summary>
    Private m_inTableIndex As Integer
    Private m_inFSTableIndex As Integer
    Private m_RiverOrderFieldIndex As Integer
    Private m_RiverOrderTypeIndex As Integer
    Private m_outTableIndex As Integer

    ''' <summary>
    ''' These strings become parameter Names. The order field parameter refers to the input table by
    ''' k_inTableName through AddDependency, so renaming one without the other breaks that link.
    ''' </summary>
    Private k_inTableName As String = "Input_Feature_Class_or_Table"
    Private k_inFSTableName As String = "Input_Flow_Split_Table"
    Private k_RiverOrderField As String = "Input_River_Order_Field"
    Private k_RiverOrderType As String = "River_Order_Type"
    Private s As String
    Private i As Integer

    ''' <summary>
    ''' Starts at -9999, meaning not yet initialized. UpdateParameters sets it to 0 on its first
    ''' run. While it is nonzero, ParameterInfo builds the parameter array once and returns the
    ''' cached copy. At 0, each call rebuilds the array after resolving the project manager.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cache of the first parameter array, filled only while m_iInitTool is nonzero.
    ''' </summary>
    Private m_parametersInit As IArray

#Region "IGPFunction2 Members"
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "AssignRiverOrder"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Assign River Order"
        End Get
    End Property

    ''' <summary>
    ''' Asks the tool's function factory for the name registered as "AssignRiverOrder". Any
    ''' exception is swallowed, which leaves pName as Nothing.
    ''' </summary>
    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pName As IName
            Try
                Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
                pName = factory.GetFunctionName("AssignRiverOrder")
            Catch
            End Try
            Return pName
        End Get
    End Property


    Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        IsLicensed = True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get

        End Get
    End Property

    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' The manager lookup runs only after UpdateParameters has marked the tool
                ' initialized. Before that, the cached array is returned if one exists.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilities
                    End If

                    ' Uses the project manager attached to the current map if there is one.
                    ' Otherwise it loads ArcHydroTools.xml from the application path and keeps the
                    ' returned node name for later lookups.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                        '############create ArcHydro layer ###################
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    If m_parametersInit IsNot Nothing Then
                        Return m_parametersInit
                    End If
                End If

                Dim [paramArray] As ESRI.ArcGIS.esriSystem.IArray
                [paramArray] = New ESRI.ArcGIS.esriSystem.Array

                Dim inDETableParam As IGPParameterEdit3 = New GPParameter
                With inDETableParam
                    .Name = k_inTableName
                    .DisplayName = "Input Feature Class or Table"
                    .DataType = New GPTableViewType
                    .Value = New GPTableView

                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                [paramArray].Add(inDETableParam)
                m_inTableIndex = 0

                '# river order field
                inDETableParam = New GPParameter()
                ' The order field is restricted to numeric fields. Its dependency on the input
                ' table makes the field list follow the table the user picks.
                inDETableParam = ApConfigGP.GetGPParameterField(ApConfigGP.ReturnNumericFieldDomain(0), "", "Input_River_Order_Field", "Input River Order Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                inDETableParam.AddDependency(k_inTableName)
                [paramArray].Add(inDETableParam)
                m_RiverOrderFieldIndex = 1

                'river order type
                Dim sNameNew As System.Array
                Dim sCodeNew As System.Array
                ' The order type choices are the names of the RiverOrderType enum. The first name
                ' is the default, and Execute turns the selected name back into its enum value.
                ApFramework.ApConfigBasic.EnumsGet(GetType(ApConfigGP.RiverOrderType), sNameNew, sCodeNew)
                Dim sList As New List(Of String)
                For Each s In sNameNew
                    sList.Add(s)
                Next
                inDETableParam = ApConfigGP.GetGPParameterStringDomain(ApConfigGP.ReturnStringCodeValueDomain(sList.ToArray), sList(0), k_RiverOrderType, "River Order Type", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(inDETableParam)
                m_RiverOrderTypeIndex = 2


                ' # input flow split layer if branches need to be updated
                inDETableParam = New GPParameter
                With inDETableParam
                    .Name = k_inFSTableName
                    .DisplayName = "Input Flow Split Table"
                    .DataType = New GPTableViewType
                    .Value = New GPTableView
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                [paramArray].Add(inDETableParam)
                m_inFSTableIndex = 3


                '#create table===============================
                'output de table
                inDETableParam = New GPParameter
                With inDETableParam
                    .Name = "Output_Feature_Class_or_Table"
                    .DisplayName = "Output Feature Class or Table"
                    .DataType = New GPTableViewType
                    .Value = New GPTableView
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .Enabled = True
                    ' The output is derived, so the user never sets it. UpdateParameters fills it
                    ' from the input table.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                End With
                [paramArray].Add(inDETableParam)
                m_outTableIndex = 4

                ' Only the first build is cached, before initialization. The Finally block below
                ' still runs a collection and waits for finalizers on every return, including the
                ' cached one.
                If m_iInitTool <> 0 Then
                    m_parametersInit = [paramArray]
                End If

                Return [paramArray]
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
                Exit Try
            Finally
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter array if it has none yet. When updateValues is set, it calls
    ''' UpdateParameters first, which replaces m_parameters with paramvalues. Both arrays then go to
    ''' InternalValidate. Any exception is logged and returned as a single error message instead of
    ''' being thrown.
    ''' </summary>
    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try

            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If

            Dim iMessages As IGPMessages
            iMessages = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, updateValues, True, envMgr)
            Me.UpdateMessages(paramvalues, envMgr, iMessages)


            Return iMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Runs the tool: it validates without updating values, resolves the project manager, checks
    ''' required fields, and ensures the order field exists. It then reads the order type and flow
    ''' split table and calls AssignRiverOrder. An exception cleans up any open edit session and is
    ''' reported as an error.
    ''' </summary>
    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim pFT As ITable
        Dim pTable As ITable

        Dim ipGPMessage As IGPMessage
        Dim ipParameter, ipParameter2 As IGPParameter
        Dim ipGPValue As IGPValue

        Dim pOutputGeoProcessor As GeoProcessor = New GeoProcessor
        Dim pGeoProcessorResult As IGeoProcessorResult
        Dim pArgArray As IVariantArray

        Dim strTemp As String
        Dim strReturn As String

        Dim lOutFieldIndex As Long

        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            '' check input
            ipGPMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' Validation errors are copied into the caller's messages and the tool stops before
            ' any data is opened.
            If ipGPMessage.IsError Then
                If message IsNot Nothing Then
                    '--write error message
                    message.Add(ipGPMessage)
                End If
                Exit Sub
            End If
            ' Same project manager resolution as in ParameterInfo. It is repeated here because
            ' Execute can run without ParameterInfo taking that branch.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            '############create ArcHydro layer ###################
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr

                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ''GP write message
            If message IsNot Nothing Then
                message.AddMessage("Reading Input Parameters...")
            End If

            ''read input
            '# input de is required
            ipParameter = paramvalues.Element(m_inTableIndex)
            ipGPValue = m_gpUtilities.UnpackGPValue(ipParameter)
            m_gpUtilities.DecodeTableView(ipGPValue, pTable, Nothing)
            ' The ordering walks downstream links, so the input must have both the HydroID key and
            ' the NextDownID pointer. If either is missing, an error is added and nothing is
            ' changed.
            If pTable.FindField("HYDROID") = -1 Then
                strTemp = "Required field HydroID is missing input " & ipGPValue.GetAsText & "."
                message.AddError(2, strTemp)
                Exit Sub
            End If
            If pTable.FindField("NEXTDOWNID") = -1 Then
                strTemp = "Required field NextDownID is missing input " & ipGPValue.GetAsText & "."
                message.AddError(2, strTemp)
                Exit Sub
            End If

            '#new field
            ipParameter2 = paramvalues.Element(m_RiverOrderFieldIndex)
            strTemp = m_gpUtilities.UnpackGPValue(ipParameter2).GetAsText

            ' When the chosen field does not exist, AddField_management is called with the input's
            ' text path, the name, type LONG and NULLABLE. The empty strings leave the other
            ' optional arguments at their defaults.
            If pTable.FindField(strTemp) < 0 Then
                pArgArray = New VarArray
                pArgArray.Add(ipGPValue.GetAsText)
                pArgArray.Add(strTemp)
                pArgArray.Add("LONG")
                pArgArray.Add("")
                pArgArray.Add("")
                pArgArray.Add("")
                pArgArray.Add("")
                pArgArray.Add("NULLABLE")
                pArgArray.Add("")
                pArgArray.Add("")

                pGeoProcessorResult = pOutputGeoProcessor.Execute("AddField_management", pArgArray, Nothing)
                ' Severity 2 means error in geoprocessor results. Its messages replace strTemp and
                ' the tool stops.
                If pGeoProcessorResult.MaxSeverity >= 2 Then
                    strTemp = ApConfigGP.ReturnGPMessages(pGeoProcessorResult)
                    message.AddError(2, strTemp)
                    Exit Sub
                End If
            End If

            '#set up index
            lOutFieldIndex = pTable.FindField(strTemp)
            ' The order type is read from m_parameters, which UpdateParameters last set to the
            ' values being run. If the text does not map to an enum member, the order type falls
            ' back to 0.
            Dim iRiverOrder As Integer = 0
            ipParameter = m_parameters.Element(m_RiverOrderTypeIndex)
            ipGPValue = m_gpUtilities.UnpackGPValue(ipParameter)
            If Not ipGPValue.IsEmpty Then
                Try
                    '#it could be non-integer here
                    iRiverOrder = ApFramework.ApConfigBasic.EnumGetValue(GetType(ApConfigGP.RiverOrderType), ipGPValue.GetAsText)
                Catch ex As Exception
                    iRiverOrder = 0
                End Try
            End If

            ' The flow split table is optional. If it is empty or cannot be decoded, pFT stays
            ' Nothing and the ordering runs without flow split information.
            ipParameter = m_parameters.Element(m_inFSTableIndex)
            ipGPValue = m_gpUtilities.UnpackGPValue(ipParameter)
            If Not ipGPValue.IsEmpty Then
                ' # the branch will not be specified in this case
                '#====================================================================================
                Try
                    m_gpUtilities.DecodeTableView(ipGPValue, pFT, Nothing)
                Catch ex As Exception
                    pFT = Nothing
                End Try
            End If

            ' A False return is passed on as a normal message using strReturn, not as an error.
            If ApConfigGP.AssignRiverOrder(ApConfigWork.pApProgMgr, pTable, pFT, strTemp, iRiverOrder, "NEXTDOWNID", 2500, "FEATUREID", trackcancel, message, strReturn) = False Then
                message.AddMessage(strReturn)
            End If

            '###End
        Catch ex As Exception
            m_gpUtilities.CleanupEditSession(True)
            message.AddError(2, ex.ToString)


        End Try

    End Sub

#Region "IGPFunction2 Members"

    Private ReadOnly Property IGPFunction2_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub

    Private ReadOnly Property IGPFunction2_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object

    End Function

    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property IGPFunction2_MetadataFile() As String
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_Name() As String
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get

        End Get
    End Property

    ''' <summary>
    ''' Only reads the error flag of the messages from InternalValidate. No message is added or
    ''' changed here.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim bError As Boolean
            bError = Messages.IsError
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

#End Region
    
    ''' <summary>
    ''' Runs on each validation with updateValues set. On the first run it marks the tool
    ''' initialized and fills blank values from a fresh ParameterInfo. It then adds the order field
    ''' to the input's schema description when the field is missing, and copies the input
    ''' description to the derived output.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Dim pParam As IGPParameter
        Dim pVal As IGPValue
        Dim j As Integer
        Try
            ' The blank values are filled only once, because m_iInitTool is set to 0 right away
            ' and this block never runs again.
            If m_iInitTool <> 0 Then

                '#when tool is initialized, copy to output if it is blank
                m_iInitTool = 0
                m_parameters = Me.ParameterInfo

                '##load value from layer file
                If m_parameters IsNot Nothing Then

                    For j = 0 To m_parameters.Count - 1
                        '#make sure it is blank
                        Dim ipParameter3 As IGPParameter3
                        ipParameter3 = paramvalues.Element(j)
                        Dim ipGPValue As IGPValue

                        ipGPValue = m_gpUtilities.UnpackGPValue(ipParameter3)
                        ' Values are copied in order, starting at index 0, and copying stops at
                        ' the first parameter that already has text. For example, if index 0 is
                        ' blank and index 1 is set, only index 0 takes the default.
                        If ipGPValue.GetAsText <> "" Then
                            Exit For
                        End If
                        pParam = m_parameters.Element(j)
                        pVal = m_gpUtilities.UnpackGPValue(pParam)

                        ipGPValue.SetAsText(pVal.GetAsText)
                        m_gpUtilities.PackGPValue(ipGPValue, ipParameter3)
                    Next

                End If
            End If
            ' From here on m_parameters holds the values being edited. Execute reads the order
            ' type and flow split table from this array.
            m_parameters = paramvalues

            pParam = paramvalues.Element(m_inTableIndex)
            pVal = m_gpUtilities.UnpackGPValue(pParam)
            If Not pVal.IsEmpty Then
                Dim pParam2 As IGPParameter
                Dim pVal2 As IGPValue
                Dim pVal_O As IGPValue
                Dim parm As IGPParameter
                Dim ipFT As IDETable
                Dim fieldName As String

                pParam2 = paramvalues.Element(m_RiverOrderFieldIndex)
                pVal2 = m_gpUtilities.UnpackGPValue(pParam2)
                ' fieldName stays empty when no order field is chosen, and the schema step below
                ' is then skipped.
                If Not pVal2.IsEmpty AndAlso pVal2.GetAsText <> "" Then
                    fieldName = pVal2.GetAsText
                End If

                ' Works on a copy of the input value. The changed copy is packed back into the
                ' input parameter below, not written to the dataset.
                pVal_O = CType(pVal.Clone, IGPValue)


                '#add new field
                ipFT = m_gpUtilities.DecodeDETable(pVal_O)
                If fieldName <> "" AndAlso ipFT IsNot Nothing Then
                    ' The new field is added only to the table description, as an integer, so the
                    ' schema shown downstream includes it before Execute creates it for real.
                    If m_gpUtilities.FindField(pVal_O, fieldName) Is Nothing Then
                        Dim fields As IFieldsEdit
                        fields = CType(ipFT.Fields, IFieldsEdit)

                        Dim newField As IFieldEdit
                        newField = New Field
                        newField.Name = fieldName
                        newField.Type = esriFieldType.esriFieldTypeInteger
                        fields.AddField(newField)
                        ipFT.Fields = CType(fields, IFields)
                    End If

                End If
                m_gpUtilities.PackGPValue(pVal_O, pParam)


                ' The parameter is fetched again after packing so the output is derived from the
                ' updated input description.
                pParam = paramvalues.Element(m_inTableIndex)
                parm = paramvalues.Element(m_outTableIndex)
                ApConfigGP.UpdateOutputDETableWithInput(pParam, parm)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Exit Try
        End Try

    End Sub


    Public Overloads Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

End Class
