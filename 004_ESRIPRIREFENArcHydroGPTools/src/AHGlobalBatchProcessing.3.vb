' Runs a configured geoprocessing model once for each subfolder of a chosen folder that holds the
' HydroDEM dataset. ParameterInfo reads the document and project environment values and loads the
' configuration into shared fields, then defines the input folder and a derived output. Validate
' fills m_parameters from ParameterInfo on first use. Execute depends on that state, so
' ParameterInfo must have run before it. For each qualifying subfolder, Execute creates target
' locations, builds a command from the configuration, validates it and runs it, and it restores
' the environment values in Finally.
#Region "Import statements"
Imports System

Imports System.IO
Imports System.Xml
Imports System.Windows.Forms

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB

Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.SpatialAnalyst


Imports ESRI.PRIREFEN.ApHydro

Imports System.Runtime.InteropServices

Imports ApFramework9
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt
Imports ESRI.ArcHydroTools9
#End Region

<Guid("d3fbedfb-6992-4dcf-8c6e-37b4b78584f4"), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHGlobalBatchProcessing"), _
 ClassInterface(ClassInterfaceType.None), _
 ComClass("d3fbedfb-6992-4dcf-8c6e-37b4b78584f4", "5bf8989a-caa7-4519-abd5-d5dabd1b7ff1", "8cc97da1-b5ea-45d5-b535-0b03a32626f5")> _
Public Class AHGlobalBatchProcessing : Implements IGPFunction
    ''' <summary>
    ''' Shared by Validate and Execute for internal validation; Execute also uses it to unpack the
    ''' folder value.
    ''' </summary>
    Protected m_gpUtilities As IGPUtilities = New GPUtilitiesClass
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo and stays Nothing until Validate first
    ''' runs; Execute validates against it.
    ''' </summary>
    Protected m_parameters As IArray

    ''' <summary>
    ''' Set by ParameterInfo and used by Execute to find the HydroDEM layer; Execute then replaces
    ''' it for each processed folder.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Holds the document name from ParameterInfo, which Finally in Execute writes back to the
    ''' environment.
    ''' </summary>
    Private m_ahdName As String
    Private m_configNodeName As String
    Private m_ahProjName As String

    ''' <summary>
    ''' Reads and restores environment values only; the per-folder runs use a separate geoprocessor.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass

    Private m_metaDataFile As String = "BatchDendriticTerrainPrepro_archydro.xml"
    ''' <summary>
    ''' Kept as a Long but narrowed with CInt by HelpContext.
    ''' </summary>
    Protected m_helpContextID As Long = 60040002                         'help topic ID 

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Must match the name that FullName asks the factory for.
            Return "BatchDendriticTerrainPrepro"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Batch Dendritic Terrain Preprocessing"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

            Try

                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                ' The returned name replaces the environment value and is the document loaded
                ' next.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

                m_apProgMgr = New ApProgWorkMgr
                ' The returned configuration node name is what Execute passes to GetApLayer.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Dim pParams As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParam As IGPParameterEdit

                ' Parameter 0, which Execute reads through paramvalues.Element(0) as a folder
                ' path.
                pParam = ApConfigGP.GetGPParameterFolder("", "in_globaldata_location", _
                                                        "Input Global Data Location", _
                                                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                        esriGPParameterType.esriGPParameterTypeRequired)
                pParams.Add(pParam)

                ' Parameter 1, a derived boolean output that defaults to False.
                pParam = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_globalbatch_complete", "Output Complete", _
                                                    esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                    esriGPParameterType.esriGPParameterTypeDerived)

                pParams.Add(pParam)

                Return pParams

            Catch ex As Exception
                ' Any failure yields Nothing, so Validate stores Nothing and calls ParameterInfo
                ' again the next time.
                Return Nothing
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                             ByVal updateValues As Boolean, _
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate

        Try
            ' Parameters are built lazily once and then reused by later Validate and Execute
            ' calls.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' Internally validate first to minimize the complexity in external
            ' validate.  Internal validate will return error if any
            ' required parameters do not have values and also provide
            ' default symbology and schema.
            Dim msg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, _
                                                                    paramvalues, _
                                                                    updateValues, _
                                                                    True, _
                                                                    envMgr)
            Return msg

        Catch ex As Exception
            ' Exceptions are turned into an error message with code 2 instead of escaping to the
            ' caller.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute

        Dim GPExe As IGeoProcessor = Nothing
        Dim tempAdd2Map As Boolean
        Try
            'validate
            Dim msg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, _
                                                                    paramvalues, _
                                                                    False, _
                                                                    False, _
                                                                    envMgr)

            Dim bCancel As Boolean = False
            If msg.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bCancel = True
            End If

            ' Only the first message gets the folder-specific error text, but the return below
            ' happens for any error severity.
            Dim pMSg As IGPMessage = msg.GetMessage(0)
            If pMSg.IsError Then
                message.AddError(2, "input global data location not defined properly.")
            End If
            If bCancel = True Then Return


            Dim gpParam As IGPParameter = paramvalues.Element(0)
            Dim gpVal As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' The folder parameter's text is treated directly as a directory path.
            Dim pGloablDLocFolder As New System.IO.DirectoryInfo(gpVal.GetAsText())
            Dim ModelLayerName As String
            Dim msgNative As String
            Dim ahdName As String

            Dim t As String = ""
            ' The name of this layer is appended to each subfolder path to find the dataset to
            ' process.
            Dim pPARLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", t)
            ' A new geoprocessor serves every per-folder run, so changing its map-output setting
            ' leaves m_geoProcessor untouched.
            GPExe = New GeoProcessorClass
            tempAdd2Map = GPExe.AddOutputsToMap
            ' The outputs of every per-folder run would otherwise be added to the map. The
            ' previous setting is kept so Finally can put it back.
            GPExe.AddOutputsToMap = False

            Dim gputils As IGPUtilities2 = New GPUtilitiesClass
            Dim pCurDLocFolder As DirectoryInfo
            ' Only immediate subfolders are visited, not nested ones.
            For Each pCurDLocFolder In pGloablDLocFolder.GetDirectories

                ' Cancellation is checked once per folder, before its work starts; the Exit Sub
                ' still runs Finally.
                If trackcancel.Continue = False Then
                    message.AddMessage("Operation cancelled by the user!")
                    Exit Sub
                End If

                ' For example, subfolder C:\Global\R1 and layer name HydroDEM give
                ' C:\Global\R1\HydroDEM.
                Dim hydroDEMFullName As String = pCurDLocFolder.FullName & "\" & pPARLayer.Name

                ' Subfolders where no dataset opens at that path are skipped without a message.
                If Not gputils.OpenDatasetFromLocation(hydroDEMFullName) Is Nothing Then

                    'create the vector and raster locations 
                    Dim rasterLocation As String
                    Dim vectorLocation As String
                    Dim pIDList As IVariantArray = New VarArrayClass()
                    pIDList.Add(hydroDEMFullName)
                    ' The tool's output 0 is read as the raster location and output 1 as the
                    ' vector location.
                    Dim pResult As IGeoProcessorResult = GPExe.Execute("CreateTargetLocations_archydro", pIDList, Nothing)
                    rasterLocation = pResult.GetOutput(0).GetAsText()
                    vectorLocation = pResult.GetOutput(1).GetAsText()

                    ' The document name is read again after the tool runs instead of reusing
                    ' m_ahdName, and the configuration is reloaded from it.
                    ahdName = GPExe.GetEnvironmentValue("ahdocument")
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    Dim configNode As String = m_apProgMgr.LoadXml(ahdName)
                    ' The model command string comes from the configuration and defaults to empty.
                    ModelLayerName = m_apProgMgr.GetFunctionParam(configNode, "GlobalBatchTerrainProcessing", "BatchProcessingModelName", "")

                    ' The first space-separated token is the tool name and the rest are its
                    ' arguments. For example, "M_tb %RASTERLOCATION% %VECTORLOCATION%" with
                    ' locations R and V runs M_tb with arguments R and V.
                    Dim ss() As String = ModelLayerName.Split(" "c)

                    msgNative = ss(0)
                    pIDList = New VarArrayClass
                    Dim msgstr As String
                    Dim i As Integer
                    ' Starts at 1 to skip the tool name in ss(0).
                    For i = 1 To ss.Length - 1
                        msgstr = (ss(i))
                        msgstr = msgstr.Replace("%RASTERLOCATION%", rasterLocation)
                        msgstr = msgstr.Replace("%VECTORLOCATION%", vectorLocation)
                        pIDList.Add((msgstr))
                    Next

                    ' A validation error is reported as a plain message, and the loop moves on to
                    ' the next folder.
                    If GPExe.Validate(msgNative, pIDList, False).MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                        message.AddMessage(ModelLayerName & " could not be validated!")
                    Else
                        'Execute the model
                        pResult = GPExe.Execute(msgNative, pIDList, Nothing)
                    End If
                End If


            Next

        Catch ex As Exception
            ' Any exception stops the remaining folders and reports the full exception text as an
            ' error.
            message.AddError(2, ex.ToString())
        Finally
            ' Restores the values captured in ParameterInfo on every exit path, including
            ' cancellation and errors.
            m_geoProcessor.SetEnvironmentValue("ahdocument", m_ahdName)
            m_geoProcessor.SetEnvironmentValue("ahprojectname", m_ahProjName)
            ' GPExe is still Nothing if the failure happened before it was created, so the setting
            ' is only put back when it exists.
            If Not GPExe Is Nothing Then GPExe.AddOutputsToMap = tempAdd2Map
        End Try
    End Sub


    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factoryIDLocal As IGPFunctionFactory = New AHGPFunctionFactory
            ' Uses the same name as Name so the factory resolves this tool.
            Return CType(factoryIDLocal.GetFunctionName("BatchDendriticTerrainPrepro"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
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

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Reports the tool as licensed unconditionally.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is given.
            Return Nothing
        End Get
    End Property

End Class
