' Defines the River Line Cleanup geoprocessing tool, which takes a stream feature class and an
' output drainage line feature class. ParameterInfo loads the Arc Hydro program configuration,
' builds the parameter list and records each layer-backed parameter in cApLayers together with its
' position. Validate caches that list and checks user values against it. Execute reads each
' recorded position from the supplied values and resolves them into configured layers.
' ParameterInfo must run before Validate or Execute, because it fills m_gpUtilities, m_apProgMgr,
' m_configNodeName, m_ahProjName and cApLayers, which the later calls read.
#Region "Imports"
Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriGeoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
#End Region

Public Class AHRiverLineCleanUp
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_metaDataFile As String = "AHRiverLineCleanUp.xml"
    ''' <summary>
    ''' The value is held as Long but handed out through the Integer HelpContext property; it fits
    ''' within Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60030022
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Stays Nothing until Validate first succeeds in building the parameter list.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As New GeoProcessor
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' The program manager and config node name are set in ParameterInfo and reused by Execute to
    ''' resolve layers.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String

    ''' <summary>
    ''' Holds one descriptor per layer-backed parameter, keyed by TagName, whose Index must equal
    ''' that parameter's position in the parameter array.
    ''' </summary>
    Private cApLayers As ESRI.PRIREFEN.ApFramework.ApLayers
    Dim i As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "RiverLineCleanUp"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "River Line Cleanup"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Any failure while creating the factory or looking up the name returns Nothing rather
            ' than raising.
            Try
                Dim pDefFac As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory()
                Return pDefFac.GetFunctionName("RiverLineCleanUp")
            Catch
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' The body is empty, so the VB default of Nothing is returned.
    ''' </summary>
    Public Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
    End Function

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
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

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        '//set to false if extension is unlicensed
        Return True
    End Function

    Public Function IsLicensed1() As Boolean
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' With an empty getter, this returns Nothing.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim pAHLayer As ESRI.PRIREFEN.ApFramework.ApLayer
            Dim pkeyName As String

            ' The array is created before the Try block so that the Return has an object; only the
            ' Catch replaces it with Nothing.
            Dim parameterArray As IArray = New ArrayClass()
            Try

                ' Validate and Execute both call m_gpUtilities, so they depend on this getter
                ' having run first.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass


                ' The manager already attached to the current map is preferred. When none is
                ' found, ArcHydroTools.xml is loaded from the application path and the returned
                ' node name is kept, and m_ahProjName is not set on that path.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim InStreamParam As IGPParameterEdit3 = New GPParameter()
                Dim OutDrainlineParam As IGPParameterEdit3 = New GPParameter()

                cApLayers = New ESRI.PRIREFEN.ApFramework.ApLayers

                Dim Max_lenParam As IGPParameterEdit3

                pAHLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", pkeyName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)

                InStreamParam = ApConfigGP.GetGPParameterFromApLayer("", pAHLayer, "in_stream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(InStreamParam)
                ' The index must match the order of the parameterArray.Add calls: 0 here and 1 for
                ' the output. Execute reads paramvalues.Element at this index, so reordering the
                ' parameters without updating these values reads the wrong value.
                pAHLayer.Index = 0
                cApLayers.Add(pAHLayer, pAHLayer.TagName)

                '***************** Output
                pAHLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", pkeyName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)

                OutDrainlineParam = ApConfigGP.GetGPParameterFromApLayer(pkeyName, pAHLayer, "out_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                parameterArray.Add(OutDrainlineParam)
                pAHLayer.Index = 1
                cApLayers.Add(pAHLayer, pAHLayer.TagName)

                ' The max length parameter is optional and disabled. It is never added to
                ' cApLayers, so Execute does not read it.
                Max_lenParam = ApConfigGP.GetGPParameterDouble(90.0, 30.0, "Max_length", "Max length of a river to be merged", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999.0, True, 0)
                Max_lenParam.Enabled = False
                parameterArray.Add(Max_lenParam)

            Catch ex As Exception
                ' Any exception discards the whole list. Validate then keeps m_parameters as
                ' Nothing and tries to rebuild it on its next call.
                parameterArray = Nothing

            Finally
                ' Forcing a collection plus finalizers releases COM objects created during the
                ' lookups.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

            Return parameterArray
        End Get
    End Property

    ''' <summary>
    ''' Parameters are built once and cached in m_parameters. Any exception is logged, and the
    ''' function then returns it as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try

            ' The list is built only once, and later calls reuse the cached definitions.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            If updateValues Then Call UpdateParameters(paramvalues, envMgr)
            ' Checks the user's values against the cached definitions. UpdateParameters, called
            ' just before, currently changes nothing.
            Dim pMessage As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Call UpdateMessages(paramvalues, envMgr, pMessage)
            Return pMessage
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    ''' <summary>
    ''' Same result as Validate, through a non-interface entry point.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim spRef As ISpatialReference

        Try
            Dim paramUnpacked As IGPValue
            Dim gpParam As IGPParameter
            Dim pAHLayer As ESRI.PRIREFEN.ApFramework.ApLayer

            ' Keyed by TagName so the resolver can pair each unpacked value with its descriptor in
            ' cApLayers.
            Dim cDstValues As New Hashtable
            For Each pAHLayer In cApLayers.Values
                gpParam = paramvalues.Element(pAHLayer.Index)
                paramUnpacked = m_gpUtilities.UnpackGPValue(gpParam)
                cDstValues.Add(pAHLayer.TagName, paramUnpacked)
                ' Bit 2 of the debug level enables echoing. For example, level 3 gives 3 And 2 =
                ' 2, so it echoes, and level 1 gives 0, so it does not.
                If (ApConfig.AppDebugLevel And 2) = 2 Then message.AddMessage(pAHLayer.Index & ". " & pAHLayer.Name & ", " & paramUnpacked.GetAsText())
            Next

            Dim strMsg As String
            Dim pApLayers As ESRI.PRIREFEN.ApFramework.ApLayers

            ' Turns the unpacked values into concrete layers. A non-empty strMsg signals failure,
            ' and spRef is released in the Finally block.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, cApLayers, cDstValues, strMsg, spRef, "", False)
            ' strMsg starts as Nothing, and VB string comparison treats Nothing as equal to "", so
            ' an untouched message counts as success.
            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Exit Sub
            End If

            If (ApConfig.AppDebugLevel And 2) = 2 Then
                For Each pAHLayer In pApLayers.Values
                    message.AddMessage(pAHLayer.Index & ". " & pAHLayer.Name & ", " & CStr(pAHLayer.pLayer Is Nothing) & ", " & CStr(pAHLayer.pTable Is Nothing))
                Next
            End If

        Catch ex As Exception
            ' Unexpected errors are reported with code -422 and the full exception text, including
            ' the stack.
            message.AddError(-422, "ApGPTool: " & ex.ToString())

        Finally

            ' Releases the COM reference to the spatial reference on every path, including early
            ' exit and exceptions.
            If Not spRef Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(spRef) : spRef = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' The body is empty, so calling this performs no work.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
    End Sub

    ''' <summary>
    ''' IsError is read, but the message set is left unchanged. Exceptions are only logged, so
    ''' validation still returns the InternalValidate messages.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            Dim resultCode As Boolean
            resultCode = Messages.IsError
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The body is empty, so Validate's update step leaves the values exactly as supplied.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

    End Sub
End Class
