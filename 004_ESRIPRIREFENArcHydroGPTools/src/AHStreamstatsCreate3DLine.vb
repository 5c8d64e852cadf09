' Implements an ArcGIS geoprocessing tool that reads a 2D line feature input and writes a 3D
' polyline output with Z and M values, optionally smoothed, through
' WshpTools.ExtractParams.doStreamstatsCreate3DLine. ParameterInfo builds the four tool parameters
' and records their positions in the index fields. Validate calls ParameterInfo if needed, then
' UpdateParameters and framework validation. Execute re-validates, falls back to the configured
' Line2D layer when the input is invalid, describes the input and output layers, resolves them and
' collects configuration values into a hashtable for the worker. It then publishes the output path
' and adds the result to the map. Execute uses m_gpUtilities and m_parameters set by those earlier
' calls, so ParameterInfo or Validate must run before it.
#Region "Imports"
Imports System
Imports System.Runtime.InteropServices

Imports System.Drawing

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.Framework.Utils
Imports ESRI.PRIREFEN.Geoprocessing.Utils
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Framework

Imports System.Xml

#End Region

''' <summary>
''' The members that carry Implements clauses are the ones the geoprocessing framework calls through
''' IGPFunction2.
''' </summary>
Public Class AHStreamstatsCreate3DLine
    Implements IGPFunction2

#Region "class member variables"
    ' metadata functions
    Public Const ClassId As String = "9a51ffda-16ec-42cc-8833-9da16f32970f" ' uid of GPTool dialog
    Public Const InterfaceId As String = "e0a407f8-6c36-4f0e-b098-583d43a191ce" 'Interface Id of the enterprise GP object
    Public Const EventsId As String = "f33fff1e-d94b-4ab2-b303-9289f7f56d06" 'Event ID of the enterprise GP object

    ''' <summary>
    ''' Returned by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "StreamstatsCreate3DLine_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext; the Long is narrowed to Integer on return.
    ''' </summary>
    Private m_helpContextID As Long = 60060513
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, Execute and UpdateParameters all call through it
    ''' without a null check.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Set to the array from ParameterInfo, but UpdateParameters overwrites it with the caller's
    ''' parameter values.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Looked up again from the map in both ParameterInfo and Execute rather than kept from an
    ''' earlier call.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr

    ''' <summary>
    ''' Nothing on the first lookup; it is set by LoadXml only when the map has no progress manager.
    ''' Execute uses it when ApConfig.ConfigNodeName is empty.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under ApConfig.AppPath, used only when a fresh progress
    ''' manager must be loaded.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Taken from the map element name only when a progress manager already exists in the map;
    ''' otherwise it keeps its earlier value.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Queried only for its AddOutputsToMap setting at the end of Execute.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    Private m_inlineIndex As Integer
    Private m_xmlconfigfileIndex As Integer
    Private m_sessionIDIndex As Integer
    Private m_outline3dIndex As Integer
    Private m_smoothIndex As Integer
    Private s As String
#End Region

#Region "ESRI-required Name and info properties"

    ''' <summary>
    ''' FullName passes the same string to the function factory, so the two literals must change
    ''' together.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "StreamstatsCreate3DLine"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Streamstats Create 3D Line"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pFactory As IGPFunctionFactory = New AHGPFunctionFactory()
            Return pFactory.GetFunctionName("StreamstatsCreate3DLine")
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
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

    ''' <summary>
    ''' Always reports true here; the Spatial Analyst license is checked at the start of Execute
    ''' instead.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' No custom dialog class is supplied.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds a new parameter array on every read; the order of the Add calls is what the index
    ''' fields below record.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                'get the progress manager
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Without a progress manager in the map, a new one loads ArcHydroTools.xml, and
                ' LoadXml supplies the config node name; with one, only the project name is
                ' refreshed.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    Me.m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'First parameter Source stream network Line2D
                Dim pArray As IArray = New ArrayClass
                ' Param0 is reused for three parameters; each is added to the array before the
                ' variable is reassigned.
                Dim Param0 As IGPParameterEdit3 = New GPParameterClass
                Dim Param1 As IGPParameterEdit3 = New GPParameterClass
                Dim strLayerMsg As String

                'create the first parameter of the tool
                Dim Line2dAheLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line2D", strLayerMsg)

                ' The input parameter gets its default from the configured Line2D layer definition
                ' and is required.
                Param0 = ApConfigGP.GetGPParameterFromApLayer("", Line2dAheLayer, "in_line2d_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pArray.Add(Param0)
                m_inlineIndex = 0

                'create 2nd parameter output line3d
                ' create the 2nd parameter of the tool ApLine
                Line2dAheLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line3D", strLayerMsg)

                ' The message from the Line3D layer lookup is passed on here, while the input
                ' parameter above receives an empty message.
                Param1 = ApConfigGP.GetGPParameterFromApLayer(strLayerMsg, Line2dAheLayer, "out_Line3D_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                pArray.Add(Param1)
                m_outline3dIndex = 1


                'SMOOTH_YES SMOOTH_NO   
                Param0 = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("SMOOTH_YES", "SMOOTH_NO"), False, "smooth", "Smooth 3D Lines", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' The Boolean created just above uses the keywords SMOOTH_YES and SMOOTH_NO,
                ' defaults to False and is optional. Execute later tests its text against "true".
                pArray.Add(Param0)
                m_smoothIndex = 2

                'input XML config file
                Dim dom0 As IGPFileDomain = New GPFileDomainClass()
                ' The file picker accepts only files with the xml extension.
                dom0.AddType("xml")
                Param0 = ApConfigGP.GetGPParameterFile(dom0, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pArray.Add(Param0)
                m_xmlconfigfileIndex = 3

                Return pArray
            Catch ex As Exception
                ' After logging, the getter leaves the Try block without a Return, so it yields
                ' Nothing.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs after both success and failure, forcing a collection and waiting for
                ' finalizers after each parameter build.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs in four steps: create parameters if needed, update derived values when updateValues is
    ''' set, run framework validation, then call UpdateMessages. Any exception becomes a single
    ''' error message with code 2.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try

            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            ' UpdateParameters also stores paramvalues in m_parameters, so from here on both
            ' arrays given to InternalValidate are the same object.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim msg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, msg)
            Return msg
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ' Execute the function given the array of the parameters
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim msg As IGPMessages
        Dim returnMsg As String
        Dim sr As ISpatialReference
        Dim bParamsReset As Boolean
        Dim iSessionID As Integer

        ' Each failure path adds an error to message and returns early. The Finally block still
        ' releases the spatial reference if it was obtained.
        Try
            ' Check the spatial analyst extension and get a license
            Call ApHydro.RasterHelper.CheckSpatialAnalystLicense(returnMsg)
            ' An empty returnMsg means the license check passed; any text stops the run before any
            ' parameter is read.
            If returnMsg <> "" Then
                message.AddError(2, returnMsg)
                Return
            End If

            ' Validates without updating values; an error-level result marks the parameters for a
            ' second validation.
            msg = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If msg.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bParamsReset = True
            End If

            ' Repeats the lookup done in ParameterInfo so the manager, node name and project name
            ' are set for this run.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml") 'the progress manager
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                Me.m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' Only the first message is inspected. If it is an error, the input parameter is
            ' replaced with the value of the configured Line2D layer and another validation is
            ' requested.
            If msg.GetMessage(0).IsError Then
                Dim param As IGPParameter = paramvalues.Element(m_inlineIndex)
                Dim gpValue1 As IGPValue = m_gpUtilities.UnpackGPValue(param)
                Dim strLayerMsg As String

                Dim Line2dAheLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line2D", strLayerMsg)
                Dim gpVal1 As IGPValue = ApConfigGP.GPValueFromApLayer(strLayerMsg, Line2dAheLayer)
                m_gpUtilities.PackGPValue(gpVal1, param)
                bParamsReset = True
            End If

            'get the spatial reference from first input parameter
            If bParamsReset Then
                ' Validation runs again only when the severity check or the fallback above flagged
                ' it.
                msg = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reused: from here it means the input is still invalid after the
            ' fallback, which ends the run.
            bParamsReset = False
            If msg.GetMessage(0).IsError Then
                message.AddError(2, "in_line2d_features not defined properly.")
                bParamsReset = True
            End If
            If bParamsReset Then Return

            Dim param0 As IGPParameter = paramvalues.Element(m_inlineIndex)
            Dim gpValue0 As IGPValue = m_gpUtilities.UnpackGPValue(param0)
            ' The input value is cast to IDEGeoDataset for its spatial reference. That reference
            ' is passed to layer resolution and released in Finally.
            sr = CType(gpValue0, ESRI.ArcGIS.Geodatabase.IDEGeoDataset).SpatialReference

            'get the output line3d 
            Dim param3 As IGPParameter = paramvalues.Element(Me.m_outline3dIndex)
            Dim gpVal3 As IGPValue = m_gpUtilities.UnpackGPValue(param3)

            Dim param4 As IGPParameter = paramvalues.Element(m_xmlconfigfileIndex)
            Dim gpVal4 As IGPValue = m_gpUtilities.UnpackGPValue(param4)
            Dim strXmlFile As String
            ' An XML file with non-empty text re-initialises ApConfig from that file and switches
            ' the config node to the one named in it; an empty value leaves the configuration as
            ' loaded.
            If Not gpVal4.IsEmpty Then
                If gpVal4.GetAsText = "" Then
                Else
                    strXmlFile = gpVal4.GetAsText
                    ApHydro.ApConfig.initConfig(strXmlFile, False)
                    Dim strConfigNode As String = ApConfigWork.GetConfigNodeName(strXmlFile)
                    ApHydro.ApConfig.ConfigNodeName = strConfigNode
                End If
            End If

            'check the configure node name, if it is empty, used the one set above 
            If ApHydro.ApConfig.ConfigNodeName = "" Then
                ApHydro.ApConfig.ConfigNodeName = m_configNodeName
            End If

            'this is to set all needed parameters
            Dim hshInParams As New Hashtable
            ' Maps each layer tag to the GP value the user supplied, so
            ' GetApLayersByGPValueCollection can bind definitions to real datasets.
            Dim hshLayerInputs As New Hashtable
            Dim apls As New ApLayers
            'add input Line2D layer information to Layer
            Dim line2DLayer As ApLayer = apls.Create("Line2D", True)
            Dim apfs0 As ApFields = line2DLayer.Fields
            Dim apField As ApField
            apField = apfs0.Create("HYDROID", ApField.ApFieldMustExist.Yes)
            apfs0.Add(apField, apField.TagName)
            apls.Add(line2DLayer, line2DLayer.TagName)
            hshLayerInputs.Add(line2DLayer.TagName, gpValue0)

            'add output Line3D shapefile or feature class to layer
            Dim Line3DInahe As ApLayer = apls.Create("Line3D", False, ApLayer.ApLayerType.ZLine3D, ApLayer.ApLayerCreation.Recreate)
            Line3DInahe.ShapeType = esriGeometryType.esriGeometryPolyline
            Line3DInahe.HasZ = ApLayer.ApHas.ApHasYes
            Line3DInahe.HasM = ApLayer.ApHas.ApHasYes

            Dim apfs00 As ApFields = Line3DInahe.Fields
            apField = apfs00.Create("FEATUREID", ApField.ApFieldMustExist.Create, esriFieldType.esriFieldTypeInteger)
            apfs00.Add(apField, apField.TagName)

            'add output Line3D layer information to Layer
            apls.Add(Line3DInahe, Line3DInahe.TagName)
            hshLayerInputs.Add(Line3DInahe.TagName, gpVal3)

            'create output field schema from input field schema   
            Dim pLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, ApHydro.ApConfig.ConfigNodeName, m_ahProjName, apls, hshLayerInputs, returnMsg, sr)
            If returnMsg <> "" Then
                message.AddError(2, returnMsg)
                Return
            End If

            'get the smoothing flag
            Dim param5 As IGPParameter = paramvalues.Element(Me.m_smoothIndex)
            Dim gpVal5 As IGPValue = m_gpUtilities.UnpackGPValue(param5)

            ' The flag becomes true only when the text equals "true" exactly, with a
            ' case-sensitive comparison; any other text leaves it false.
            Dim bSmooth As Boolean = False
            If Not gpVal5 Is Nothing Then
                If gpVal5.GetAsText = "true" Then bSmooth = True
            End If


            ' XMLCONFIG is passed only when a config file was actually given.
            If strXmlFile <> "" Then
                ApConfigBasic.HashtableAddValue(hshInParams, "XMLCONFIG", strXmlFile)
            End If

            Dim LatLongType As New Hashtable
            Dim GeoDatumList() As String = Nothing
            Dim strGeoDatumList As String
            ' Reads the GeographicDatumList entry under WshParams, defaulting to an empty string,
            ' which skips the split below.
            strGeoDatumList = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName, "WshParams", "GeographicDatumList", "")

            If strGeoDatumList <> "" Then
                ' Splits on semicolons, so "A;B;C" yields three names; an empty segment such as in
                ' "A;;B" stays as an empty name.
                GeoDatumList = strGeoDatumList.Split(";")
            End If
            If Not GeoDatumList Is Nothing Then
                If GeoDatumList.Length > 0 Then
                    For i = 0 To GeoDatumList.Length - 1
                        ' Walks the list backwards: for "A;B;C", i = 0 adds C, i = 1 adds B, i = 2
                        ' adds A, each with an empty value.
                        ApConfigBasic.HashtableAddValue(LatLongType, GeoDatumList(GeoDatumList.Length - 1 - i), "")

                    Next
                End If
            End If
            ' The table is stored even when no datum list was configured, so the worker always
            ' receives a LATLONGTYPE entry.
            ApConfigBasic.HashtableAddValue(hshInParams, "LATLONGTYPE", LatLongType, True)

            Dim strArea As String = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName, "GlobalPointDelineation", "GeoTransformationArea")
            ' Passes the GeoTransformationArea setting from the GlobalPointDelineation section to
            ' the worker unchanged.
            ApConfigBasic.HashtableAddValue(hshInParams, "GeoTransformationArea", strArea, True)

            'extract the stream network elements
            WshpTools.ExtractParams.doStreamstatsCreate3DLine(pLayers, ApHydro.ApConfig.ConfigNodeName, hshInParams, iSessionID, trackcancel, message, returnMsg, bSmooth)

            'add output lines to output parameter
            Dim pLine3DLayer As ApLayer = pLayers.GetApLayerByTagName("Line3D")
            ' After the worker runs, the output layer is found again by its Line3D tag. Its
            ' feature class path is packed into the output parameter only when the framework
            ' allows adding to the map.
            If m_gpUtilities.CanAddToMap Then
                gpVal3 = m_gpUtilities.CreateParameterValue(pLine3DLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(gpVal3, param3)
                ' Adding to the map and applying symbology follow the geoprocessor's
                ' AddOutputsToMap setting; the output parameter text is set in either case.
                If m_geoProcessor.AddOutputsToMap Then
                    m_gpUtilities.AddToMap(gpVal3, pLine3DLayer.Name)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pLine3DLayer)
                End If
                param3.Value.SetAsText(pLine3DLayer.FullDataPathFC)
            End If

            ' Worker errors are joined with no separator: a returned "X" and a RETURNMSG of "Y"
            ' give "XY".
            If Not hshInParams Is Nothing Then
                If returnMsg = "" Then
                    returnMsg = ApConfigBasic.HashtableGetString(hshInParams, "RETURNMSG")
                Else
                    returnMsg = returnMsg + ApConfigBasic.HashtableGetString(hshInParams, "RETURNMSG")
                End If
            End If

            ' Any collected text is reported as one error, but the method still returns normally.
            If returnMsg <> "" Then
                message.AddError(2, returnMsg)
            End If

            Return
        Catch ex As Exception
            ' The full exception text, including the stack trace, is added as an error with code
            ' 2.
            message.AddError(2, ex.ToString)
            Return
        Finally
            ' Releasing the COM spatial reference here covers every exit after it was assigned,
            ' including the early Returns.
            If Not sr Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sr)
                sr = Nothing
            End If
        End Try

    End Sub 'Execute

#End Region

#Region "Private Functions"


#End Region

#Region "IGPFunction2 members - really this object implements two interface factories... ugly but necessary"
    ' not used but needed for IGPFunction2  
    Private ReadOnly Property IGPFunction2_DialogCLSID() As UID
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
    End Sub

    Private ReadOnly Property IGPFunction2_FullName() As IName
        Get
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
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
    ''' Leaves Messages unchanged; any exception from the conversion to IGPMessage or the IsError
    ''' check is logged rather than raised.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim msg As IGPMessage = Messages
            If msg.IsError Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the incoming values as m_parameters. When the input line value is not empty, it
    ''' derives the output's properties from the input through UpdateOutputProperties and writes
    ''' them back into the output parameter.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try
            m_parameters = paramvalues
            Dim param As IGPParameter = paramvalues.Element(m_inlineIndex)
            Dim gpValue0 As IGPValue = m_gpUtilities.UnpackGPValue(param)

            ' With an empty input nothing is derived, so the output parameter keeps whatever the
            ' user entered.
            If Not gpValue0.IsEmpty Then
                Dim param3 As IGPParameter = paramvalues.Element(m_outline3dIndex)
                Dim gpValue3 As IGPValue

                gpValue0 = m_gpUtilities.UnpackGPValue(param)
                gpValue3 = m_gpUtilities.UnpackGPValue(param3)

                ApConfigGP.UpdateOutputProperties(pEnvMgr, gpValue0, gpValue3)
                m_gpUtilities.PackGPValue(gpValue3, param3)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try

    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

#End Region

End Class
