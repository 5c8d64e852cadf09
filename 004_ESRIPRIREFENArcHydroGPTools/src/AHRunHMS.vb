#Region "Imports"
Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports System.Windows.Forms
#End Region


''' <summary>
''' Geoprocessing tool that runs an HMS model file for a named run, between a start and end time at
''' a given interval. It then sets the derived out_complete Boolean to True or False, depending on
''' whether the run returned a message.
''' </summary>
Public Class AHRunHMS
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_geoProcessor As New GeoProcessor
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    Private m_metaDataFile As String = "RunHMS_archydro.xml"
    Private m_helpContextID As Long = 60060303
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String

    'Specific index
    Private m_hmsFileIndex As Integer
    ''' <summary>
    ''' Parameter positions, assigned in ParameterInfo in the same order the parameters are added.
    ''' They are all 0 until ParameterInfo runs, so Execute depends on it having run.
    ''' </summary>
    Private m_startDateIndex As Integer
    Private m_endDateIndex As Integer
    Private m_timeIntervalIndex As Integer
    Private m_runNameIndex As Integer
    Private m_outputCompleteIndex As Integer
    ''' <summary>
    ''' Starts at -9999, so the first ParameterInfo call skips the configuration block. The Finally
    ''' there sets it to 0, so every later call runs that block.
    ''' </summary>
    Private m_iInitTool As Integer = -9999

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "RunHMS"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Run HMS"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pDefFac As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory()
            Return pDefFac.GetFunctionName("RunHMS")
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
        '//set to false if extension is unlicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    'If your function uses a custom dialog, return the identifier for your custom dialog here.
    'NOTE:  Even if you do not make use of a custom dialog, this property is used to identify
    'your function within the toolbox customization dialog.
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get

            Return Nothing
        End Get
    End Property

    'This property returns an array of parameter objects that define
    'your function's user interface.
    'The creation of the parameters and the setting of their properties may
    'be done in this property or in the Validate method.
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim parameterArray As IArray
            Try
                ' Validate and Execute call m_gpUtilities, which is created only inside this
                ' block. A program manager held by the current map is reused; otherwise
                ' ArcHydroTools.xml is loaded from the application path.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If

                End If

                ' A new array is built on every call. Each m_*Index assignment below must match
                ' the number of Add calls before it, because Execute reads values by those
                ' indices.
                parameterArray = New ArrayClass()
                Dim param1 As IGPParameterEdit3 = New GPParameter()
                Dim param2 As IGPParameterEdit3 = New GPParameter()

                '1. HMS File
                Dim hmsFileFilter As New GPFileDomainClass
                ' Restricts the file picker to the hms extension.
                hmsFileFilter.AddType("hms")
                param1 = ApConfigGP.GetGPParameterFile(hmsFileFilter, "", "input_hmsfile", "Input HMS File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(param1)
                m_hmsFileIndex = 0

                '2. Start Date
                param1 = ApConfigGP.GetGPParameterDate("start_time", "Start Time [mm/dd/yyyy 00:00:00]", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(param1)
                m_startDateIndex = 1

                '3. End Date
                param1 = ApConfigGP.GetGPParameterDate("end_time", "End Time [mm/dd/yyyy 00:00:00]", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(param1)
                m_endDateIndex = 2

                '4. Time Interval
                param1 = ApConfigGP.GetGPParameterLong(1, 1, "time_interval", "Time Interval", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, True, 0)
                parameterArray.Add(param1)
                m_timeIntervalIndex = 3

                '5. HMS Run Name
                param1 = ApConfigGP.GetGPParameterString("Run 1", "hms_run_name", "HMS Run Name", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(param1)
                m_runNameIndex = 4

                '6. Output Complete
                param2 = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                ' Derived output at position 5. The user never enters it; Execute writes it after
                ' the run.
                parameterArray.Add(param2)
                m_outputCompleteIndex = 5


                ' The Finally below still runs before this value is returned.
                Return parameterArray

            Catch ex As Exception
                ' After logging, the property returns Nothing. Validate then calls it again on its
                ' next run, because m_parameters stays Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Set on every path, including failure, so later calls load the configuration.
                m_iInitTool = 0
                System.GC.Collect()
                ' Blocks until the finalizers of the objects just collected have run.
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' This is where the parameters are initialized and the default values are set. The parameter's
    ''' values are set according to the arguments passed in or else the default value is set. After
    ''' the initial parameter values have been set, the InternalValidate method is called to set the
    ''' rest of the parameter's proprties.
    ''' </summary>
    ''' <param name="paramvalues">An array of parameters that needs its values initialized</param>
    ''' <param name="updateValues">A flag specifying whether or not the values should be set according
    ''' to the arguments passed in.</param>
    ''' <param name="envMgr">Geoprocessing Environment Manager object. The object may be configured
    ''' with settings that needs to be used when initializing the parameters (eg. the current 
    ''' workspace for the tool needs to be known or the out coordinate system) so that the workspace
    ''' variables can be included and validated.</param>
    ''' <returns>An IGPMessages object that contains any exceptions that may have occured due to initialization of
    ''' the parameters, otherwise Nothing should be returned.</returns>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        ' Builds the parameters if needed, applies custom updates, and runs InternalValidate
        ' against the parameter definitions before adjusting messages. An exception is logged and
        ' returned as an error message.
        Try
            'Make sure the pArrayOfParameters is valid
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            'Updates the parameters before calling internal validate. This should
            'contain any custom validation.
            If updateValues Then Call UpdateParameters(paramvalues, envMgr)

            'Call internal validate to ensure that all the parameter properties and
            'the values the user has input are consistent with the parameter datatypes
            Dim pMessage As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'Updates any messages. Defined by this function only.
            Call UpdateMessages(paramvalues, envMgr, pMessage)

            Return pMessage
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

    End Sub

    ''' <summary>
    ''' Update any messages created from internal validation along with those created with
    ''' internal tests. These messages can be appended to, replace, or cleared.
    ''' </summary>
    ''' <param name="paramvalues">The array of parameters whose messages are to be updated.</param>
    ''' <param name="pEnvMgr">Geoprocessing Environment Manager object. The object may be configured
    ''' with settings that needs to be used when initializing the parameters (eg. the current 
    ''' workspace for the tool needs to be known or the out coordinate system) so that the workspace
    ''' variables can be included and validated.</param>
    ''' <param name="Messages">The IGPMessages with all error, warning, and information messages</param>
    ''' <remarks></remarks>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim resultCode As Boolean
            resultCode = Messages.IsError

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the program manager on every run instead of relying on state left by ParameterInfo.
    ''' Each value is then read at the index recorded when the parameters were built.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            'Load Program Configuration and legend
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim iDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            Dim gpParam As IGPParameter

            'Input HMS File
            gpParam = paramvalues.Element(m_hmsFileIndex)
            Dim v_hms_file As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            'Start Date
            gpParam = paramvalues.Element(m_startDateIndex)
            Dim v_start_date As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            'End Date
            gpParam = paramvalues.Element(m_endDateIndex)
            Dim v_end_date As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            'Time Interval
            gpParam = paramvalues.Element(m_timeIntervalIndex)
            Dim v_time_interval As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            'Run HMS
            gpParam = paramvalues.Element(m_runNameIndex)
            Dim v_hms_run_name As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            Dim strMsg As String

            ' Every value reaches RunHMS as text except the interval, which CLng converts. Text
            ' that CLng cannot convert throws and lands in the Catch below. This code treats a
            ' non-empty strMsg as failure.
            ArcHydroOp.RunHMS(v_hms_file.GetAsText, _
                            v_start_date.GetAsText, _
                            v_end_date.GetAsText, _
                            CLng(v_time_interval.GetAsText), _
                            v_hms_run_name.GetAsText, _
                            iDebugLevel, trackcancel, message, strMsg)

            gpParam = paramvalues.Element(m_outputCompleteIndex)
            ' An empty message means success, and out_complete becomes True. Otherwise
            ' out_complete becomes False and the message is added as error 2.
            If Not strMsg = "" Then
                gpParam.Value.SetAsText("False")
                message.AddError(2, strMsg)
            Else
                gpParam.Value.SetAsText("True")
            End If


        Catch ex As Exception
            ' The exception is both logged and added as an error. out_complete is not set on this
            ' path.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        End Try
    End Sub

End Class
