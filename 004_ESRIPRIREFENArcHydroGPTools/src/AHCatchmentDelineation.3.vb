' Builds a catchment raster from a flow direction raster and a link raster by running the Spatial
' Analyst Watershed tool inside a geoprocessing function. ParameterInfo reads the "ahdocument" and
' "ahprojectname" environment values and loads that configuration through ApProgWorkMgr. It then
' defines three parameters, two inputs and one output, with defaults taken from the configured
' FlowDirGrid, LinkGrid and CatchmentGrid layers. Validate and Execute both run internal
' validation; when an input is in error they put the configured default back into it and validate
' again. Execute then resolves the output path, runs the tool and writes all three layers back to
' the document. Validate depends on the manager, node name and project name that ParameterInfo
' stores in fields, and it triggers ParameterInfo itself when m_parameters is still Nothing.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ArcHydroGPTools.AHGPParameter
Imports ESRI.PRIREFEN.ArcHydroGPTools.ApConfigGP

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ApFramework9
Imports ESRI.PRIREFEN.ArcHydroGPTools.HelpIds

''' <summary>
''' ProgId and ComClass register the class for COM creation; the three GUIDs are the class,
''' interface and event identifiers, in the order ComClassAttribute expects.
''' </summary>
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHCatchmentDelineation"), _
 ComClass("ba2ba17c-6b54-49f4-bd37-6f2cf452593c", "977ccbed-9f97-449f-9f1e-dcaee204bead", "9cea3346-eaca-41a5-9287-a03bf877b0e7")> _
Public Class AHCatchmentDelineation
    Implements IGPFunction

    ''' <summary>
    ''' Text shown to users; the internal tool name returned by Name is a separate string.
    ''' </summary>
    Private Const m_DisplayName As String = "Catchment Grid Delineation"
    Private m_metaDataFile As String = "CatchmentGridDelineation_archydro.xml"
    ''' <summary>
    ''' Held as Long but narrowed with CInt in HelpContext; the value fits in an Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60030004
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities
    ''' <summary>
    ''' Set from the "ahdocument" environment value and passed through CheckAndCreateAHD in
    ''' ParameterInfo, then re-read raw in Execute.
    ''' </summary>
    Private m_ahdName As String ' initialized in "set" methods
    Private m_ahProjName As String ' set from environment
    ''' <summary>
    ''' Returned by LoadXml; it is the key for every later ApConfigGP lookup and for saving the
    ''' document.
    ''' </summary>
    Private m_configNodeName As String ' initialized in first "set" method
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr ' initialized in "set" method
    ''' <summary>
    ''' Parameter definitions from ParameterInfo, cached on the first Validate call and reused for
    ''' every InternalValidate call, including those in Execute.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Creates the utilities used for packing and validating values and the geoprocessor used to
    ''' read environment values and run the Watershed tool.
    ''' </summary>
    Public Sub New()
        m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    End Sub

#Region "IGPFunction Members"

    ReadOnly Property Name() As String Implements _
    ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "CatchmentGridDelineation"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements _
    ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return m_DisplayName
        End Get
    End Property

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements _
       ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Asks this package's function factory for the name object, using the same string that
            ' Name returns.
            Dim gpFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return gpFunctionFactory.GetFunctionName("CatchmentGridDelineation")
        End Get
    End Property

    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements _
     ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always reports licensed, so no license check gates the tool.
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied.
            Return Nothing
        End Get
    End Property

    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' CheckAndCreateAHD may return a different document name, and that returned name
                ' is the one loaded below.
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                ' The node name returned here identifies the configuration that every GetApLayer
                ' call below reads.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Dim pArrayOut As IArray = New ESRI.ArcGIS.esriSystem.Array
                ' Filled ByRef by each GetApLayer call, so every call overwrites it; only the
                ' value from the CatchmentGrid lookup is used, as the output's display name.
                Dim displayNameOut As String


                '*********************************************
                ' Input flow direction raster
                '*********************************************
                Dim apFlowDir As ApFramework9.ApLayer
                apFlowDir = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", displayNameOut)
                Dim pInFlowDir As IGPParameterEdit
                ' Input parameters get an empty display name; their defaults come from the
                ' configured layer.
                pInFlowDir = ApConfigGP.GetGPParameterFromApLayer("", _
                                        apFlowDir, _
                                        "in_flow_direction_raster", _
                                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                                        esriGPParameterType.esriGPParameterTypeRequired)
                ' The order of Add calls fixes the indexes 0, 1 and 2 that Validate and Execute
                ' use to find each parameter.
                pArrayOut.Add(pInFlowDir)

                '*********************************************
                ' Input flow links raster
                '*********************************************

                Dim apFlowLink As ApFramework9.ApLayer
                apFlowLink = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LinkGrid", displayNameOut)
                Dim pInFlowLinks As IGPParameterEdit
                pInFlowLinks = ApConfigGP.GetGPParameterFromApLayer("", _
                                        apFlowLink, _
                                        "in_link_raster", _
                                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                                        esriGPParameterType.esriGPParameterTypeRequired)

                pArrayOut.Add(pInFlowLinks)

                '*********************************************
                ' Output catchment grid
                '*********************************************

                Dim apCatGrid As ApFramework9.ApLayer
                apCatGrid = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", displayNameOut)
                Dim pOutCatchmentGrid As IGPParameterEdit

                pOutCatchmentGrid = ApConfigGP.GetGPParameterFromApLayer(displayNameOut, _
                                        apCatGrid, _
                                        "out_catchment_raster", _
                                        esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                        esriGPParameterType.esriGPParameterTypeRequired)
                pArrayOut.Add(pOutCatchmentGrid)


                Return pArrayOut
            Catch ex As Exception
                ' Any failure while reading the configuration yields Nothing rather than a partial
                ' parameter list.
                Return Nothing
            End Try
        End Get
    End Property

    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' Builds the definitions on first use, which also sets the manager and node fields that
        ' the fallback lookups below read.
        If m_parameters Is Nothing Then
            m_parameters = ParameterInfo
        End If
        If m_gpUtilities Is Nothing Then
            m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
        End If

        '*****************************************************
        ' first check whether input rasters are well defined
        Dim elemError As Boolean = False

        Dim apFlowDir As ApFramework9.ApLayer
        Dim inFlowParam As IGPParameter
        Dim displayNameOut As String
        Dim apOutLayer As ApFramework9.ApLayer

        Dim inFlowGPValue As IGPValue
        Dim outGPValue As IGPValue

        '*************************
        ' flowdirection grid
        Dim inVarMap As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        ' The code reads message i as the validation result for parameter i, so index 0 is the
        ' flow direction raster.
        If inVarMap.GetMessage(0).IsError() Then
            ' On error the user's value is replaced by the value built from the configured
            ' FlowDirGrid layer.
            inFlowParam = CType(paramvalues.Element(0), IGPParameter)
            inFlowGPValue = m_gpUtilities.UnpackGPValue(inFlowParam)
            apFlowDir = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                              "FlowDirGrid", displayNameOut)
            outGPValue = ApConfigGP.GPValueFromApLayer(displayNameOut, apFlowDir, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(outGPValue, inFlowParam)
            elemError = True
        End If

        '*************************
        ' link grid
        If inVarMap.GetMessage(1).IsError() Then
            inFlowParam = CType(paramvalues.Element(1), IGPParameter)
            inFlowGPValue = m_gpUtilities.UnpackGPValue(inFlowParam)
            apOutLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                              "LinkGrid", displayNameOut)
            outGPValue = ApConfigGP.GPValueFromApLayer(displayNameOut, apOutLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(outGPValue, inFlowParam)
            elemError = True
        End If
        ' refresh parameter info
        If elemError = True Then
            ' Validates again so the returned messages describe the substituted defaults, not the
            ' rejected values.
            inVarMap = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        End If

        ' update the output grid information
        If inVarMap.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
            Dim inParam As IGPParameter
            Dim inGPValue As IGPValue
            Dim outParam As IGPParameter
            Dim outGPValueNew As IGPValue

            ' The link raster, not the flow direction raster, supplies the properties copied to
            ' the output.
            inParam = CType(paramvalues.Element(1), IGPParameter)
            inGPValue = m_gpUtilities.UnpackGPValue(inParam)
            ' An empty link value leaves the output parameter unchanged.
            If Not inGPValue.IsEmpty() Then
                ' update the output parameter
                outParam = CType(paramvalues.Element(2), IGPParameter)
                outGPValueNew = m_gpUtilities.UnpackGPValue(outParam)
                ApConfigGP.UpdateOutputProperties(envMgr, inGPValue, outGPValueNew)
                ' Writes the updated output value back so the dialog shows it.
                m_gpUtilities.PackGPValue(outGPValueNew, outParam)
            End If
        End If

        ' Returns the messages from the last validation pass.
        Return inVarMap
    End Function

    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            '*********
            ' validate input parameters
            Dim inVarMap As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim isErrorOccurred As Boolean = False
            ' Any error, including one on the output, forces the second validation pass further
            ' down.
            If inVarMap.MaxSeverity = ESRI.ArcGIS.Geodatabase.esriGPMessageSeverity.esriGPMessageSeverityError Then
                isErrorOccurred = True
            End If


            ' Same default substitution as in Validate, so a run with an unset input still uses
            ' the configured layer.
            If inVarMap.GetMessage(0).IsError() Then
                Dim inFlowParam As IGPParameter
                Dim inFlowGPValue As IGPValue
                Dim apFlowDir As ApFramework9.ApLayer
                Dim defaultGPValue As IGPValue
                Dim displayNameOut As String
                inFlowParam = CType(paramvalues.Element(0), IGPParameter)
                inFlowGPValue = m_gpUtilities.UnpackGPValue(inFlowParam)
                apFlowDir = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                  "FlowDirGrid", displayNameOut)
                defaultGPValue = ApConfigGP.GPValueFromApLayer(displayNameOut, apFlowDir, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(defaultGPValue, inFlowParam)
                isErrorOccurred = True
            End If
            If inVarMap.GetMessage(1).IsError() Then
                Dim inFlowParam As IGPParameter
                Dim inFlowGPValue As IGPValue
                Dim apFlowLink As ApFramework9.ApLayer
                Dim defaultGPValue As IGPValue
                Dim displayNameOut As String
                inFlowParam = CType(paramvalues.Element(1), IGPParameter)
                inFlowGPValue = m_gpUtilities.UnpackGPValue(inFlowParam)
                apFlowLink = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                  "LinkGrid", displayNameOut)
                defaultGPValue = ApConfigGP.GPValueFromApLayer(displayNameOut, apFlowLink, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(defaultGPValue, inFlowParam)
                isErrorOccurred = True

            End If
            If isErrorOccurred = True Then
                ' Revalidates after substitution; the flag is then reset so that only the new
                ' per-parameter results decide whether to stop.
                inVarMap = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' check errors again
            isErrorOccurred = False
            If inVarMap.GetMessage(0).IsError() Then
                ' Each parameter that is still wrong gets its own message, all with error code 2.
                message.AddError(2, "in_flow_direction_raster not defined properly.")
                isErrorOccurred = True
            End If
            If inVarMap.GetMessage(1).IsError() Then
                message.AddError(2, "in_link_raster not defined properly.")
                isErrorOccurred = True
            End If
            If inVarMap.GetMessage(2).IsError() Then
                message.AddError(2, "out_catchment_raster not defined properly.")
                isErrorOccurred = True
            End If
            If isErrorOccurred = True Then
                ' Stops before any data is touched; the caller sees the messages added above.
                Return
            End If

            '*************************************
            ' the core functionality
            '************************************
            Dim inFlowDirParam As IGPParameter
            Dim inFlowLinkParam As IGPParameter

            Dim outCatchmentParam As IGPParameter
            Dim outGPValue As IGPValue
            Dim inFlowDirGPValue As IGPValue
            Dim inFlowLinkGPValue As IGPValue
            Dim outWorkspace As String
            Dim outRasterName As String

            inFlowDirParam = CType(paramvalues.Element(0), IGPParameter)
            inFlowDirGPValue = m_gpUtilities.UnpackGPValue(inFlowDirParam)
            inFlowLinkParam = CType(paramvalues.Element(1), IGPParameter)
            inFlowLinkGPValue = m_gpUtilities.UnpackGPValue(inFlowLinkParam)

            outCatchmentParam = CType(paramvalues.Element(2), IGPParameter)
            outGPValue = m_gpUtilities.UnpackGPValue(outCatchmentParam)
            ' Re-reads the environment and reloads the configuration, replacing what ParameterInfo
            ' stored, so execution uses the document state at run time.
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")

            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            ' Raster location from the project configuration, passed to the path resolver below.
            Dim locRasters As String = m_apProgMgr.GetRasterLocation(m_configNodeName, m_ahProjName)

            '*************************************
            'new algrithm
            '*************************************

            ApConfigGP.GetOutputDataPathAndNameFromGPValue(outGPValue, outWorkspace, outRasterName, locRasters)

            ' check overwrite output settings
            Dim overwriteExistingFiles As Boolean
            ' When overwrite is on, an existing output is deleted before the tool writes; when it
            ' is off, nothing is deleted.
            overwriteExistingFiles = m_geoProcessor.OverwriteOutput
            If overwriteExistingFiles = True Then
                If m_gpUtilities.Exists(outGPValue) Then
                    m_gpUtilities.Delete(outGPValue)
                End If
            End If

            ' Set up the call Arguments variant array for the tool
            Dim args As IVariantArray = New VarArray
            ' Watershed arguments in order: flow direction raster, pour point data (here the link
            ' raster, so each link zone yields a catchment), output raster, and an empty optional
            ' pour point field.
            args.Add(inFlowDirGPValue.GetAsText())
            args.Add(inFlowLinkGPValue.GetAsText())
            ' Joins workspace and name with a backslash, e.g. workspace "D:\ws" and name "cat"
            ' give "D:\ws\cat".
            args.Add(outWorkspace & "\" & outRasterName)
            args.Add("")

            ' Execute the tool
            m_geoProcessor.Execute("Watershed_sa", args, trackcancel)

            '*******************
            ' update ahd and reset output parameter
            If m_ahdName <> "" Then
                ApConfigGP.UpdateApLayerNode(inFlowLinkGPValue, m_apProgMgr, m_configNodeName, m_ahProjName, "LinkGrid")
                ApConfigGP.UpdateApLayerNode(inFlowDirGPValue, m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid")
                ' Stores the input and output values under their layer keys so later tools default
                ' to them.
                ApConfigGP.UpdateApLayerNode(outGPValue, m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid")
                ' Persists the updated configuration node to the document file.
                m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)
                ' Resets the output to the full path that was actually written.
                outCatchmentParam.Value.SetAsText(outWorkspace & "\" & outRasterName)
            End If



        Catch ex As Exception
            ' Every exception is reported as an error message with its full text and is not
            ' rethrown.
            message.AddError(2, ex.ToString)
        Finally

        End Try

    End Sub

#End Region


End Class
