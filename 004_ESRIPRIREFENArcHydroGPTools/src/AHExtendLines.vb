' Registers a geoprocessing tool that copies a line feature class, or the class behind a line
' layer, to a new output feature class and then lengthens the copied lines at their start, end or
' both ends by a user distance. ParameterInfo defines four parameters and records their positions
' in the index fields; Validate, UpdateParameters and Execute read values by those positions.
' ParameterInfo also creates the shared m_gpUtilities object, so it has to run before
' UpdateParameters or Execute. Execute copies the input, converts the distance with
' GetDistanceInMapUnits into the output dataset's units and hands the work to ApConfigGP.DoExtend,
' so the input data is never edited.
#Region "Imports"

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
#End Region

''' <summary>
''' Implements IGPFunction2 so the geoprocessing framework can list, validate and run the tool
''' through the members below.
''' </summary>
Public Class AHExtendLines
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    'local variables to hold function member properties
    Private m_metaDataFile As String = "ExtendLines_archydro.xml"
    ''' <summary>
    ''' Help topic number handed back through HelpContext; it is stored as Long and returned as
    ''' Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60030028

    'local variable
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo after the first Validate, then is
    ''' overwritten with the live value array by UpdateParameters and Execute.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' Program manager found in the current map, or loaded from ArcHydroTools.xml when the map has
    ''' none; ParameterInfo uses it to look up configured layer names.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Read only in Execute, for its AddOutputsToMap setting, which decides whether the result is
    ''' added to the map.
    ''' </summary>
    Private m_geoProcessor As New GeoProcessor
    ''' <summary>
    ''' Passed to GetProgMgrInMap before it has a value; it is set only when the XML fallback in
    ''' ParameterInfo runs LoadXml.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of the four parameters within the array ParameterInfo builds (0 input, 1 extend
    ''' type, 2 distance, 3 output); if the Add calls are reordered, these assignments must change
    ''' with them.
    ''' </summary>
    Private m_inFCIndex As Integer
    Private m_inExtTypeIndex As Integer
    Private m_inExtDistance As Integer
    Private m_outFCIndex As Integer


    ''' <summary>
    ''' The internal tool name, which must match the name requested from the function factory in
    ''' FullName.
    ''' </summary>
    ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "ExtendLines"
        End Get
    End Property

    ReadOnly Property DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Extend Lines"
        End Get

    End Property


    ''' <summary>
    ''' Asks the tool's factory for its name object; if the factory throws, the Get ends without a
    ''' Return and yields Nothing.
    ''' </summary>
    ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Try
                Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
                Return factory.GetFunctionName("ExtendLines")
            Catch ex As Exception
            End Try
        End Get
    End Property


    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing

    End Function


    ReadOnly Property HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return Me.m_helpContextID
        End Get

    End Property

    ReadOnly Property HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get

    End Property

    ''' <summary>
    ''' Always reports the tool as licensed, so the framework runs no license check before it.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public Function IsLicensed1() As Boolean
    End Function

    ReadOnly Property MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return Me.m_metaDataFile
        End Get

    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'gp dialogs have not been implemented in this example
            'so return null
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Builds a new parameter array on every call and also lazily creates m_gpUtilities, which
    ''' every other method relies on.
    ''' </summary>
    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim configNodeName As String
            Try
                If Me.m_gpUtilities Is Nothing Then Me.m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
                'get apProgMan
                Me.m_apProgMgr = ApConfigGP.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
                ' With no manager in the map, a new one is loaded from the XML beside the
                ' application, and LoadXml returns the config node name used for the layer lookups
                ' below.
                If Me.m_apProgMgr Is Nothing Then
                    Me.m_apProgMgr = New ApProgworkMgr
                    Me.m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    Me.m_configNodeName = Me.m_apProgMgr.LoadXml(Me.m_ahdName)
                Else
                    ' With a manager present, the project name comes from the current map element
                    ' and picks the project section for the layer lookups.
                    Me.m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(Me.m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)
                End If

                Dim pParams As New ESRI.ArcGIS.esriSystem.Array
                'input feature class
                Dim configInFC As ApLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "Line2D", configNodeName, True, ApLayer.ApLayerType.Feature, esriGeometryType.esriGeometryPoint)
                Dim inGpParameterFC As ESRI.ArcGIS.Geoprocessing.GPParameter = ApConfigGP.GetGPParameterFromApLayer("", configInFC, "in_line_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                Dim pGPParamEdit As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = inGpParameterFC

                pParams.Add(pGPParamEdit)

                Me.m_inFCIndex = 0

                'input extend_type
                pGPParamEdit = ApConfigGP.GetGPParameterStringDomain(ApConfigGP.ReturnStringCodeValueDomain({"Start", "End", "All"}), "All", "extend_type", "Extend from", esriGPParameterDirection.esriGPParameterDirectionInput)
                pParams.Add(pGPParamEdit)
                Me.m_inExtTypeIndex = 1

                'input extend_distance
                inGpParameterFC = ApConfigGP.GetGPParameterLinearUnit(esriUnits.esriUnknownUnits, 30, "extend_distance", "Extend distance", esriGPParameterDirection.esriGPParameterDirectionInput)
                pGPParamEdit = inGpParameterFC
                pParams.Add(pGPParamEdit)
                ' Links the distance parameter to the input parameter by name so the framework
                ' relates the unit to the input data.
                pGPParamEdit.AddDependency("in_line_features")
                Me.m_inExtDistance = 2
                'output 
                Dim configOutFC As ApLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "ExtendedLine", configNodeName, _
                                                                True, ApLayer.ApLayerType.Feature, esriGeometryType.esriGeometryPoint)
                ' The output parameter takes its default from the configured "ExtendedLine" layer.
                inGpParameterFC = ApConfigGP.GetGPParameterFromApLayer(configNodeName, configOutFC, "out_extendedline_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                pParams.Add(inGpParameterFC)
                Me.m_outFCIndex = 3

                Return pParams
            Catch e As Exception
                ' On failure the error is logged and the property returns Nothing, so callers
                ' receive no parameter array.
                ApConfig.Write2Log(e.ToString)
            Finally
                ' Forces a full collection and waits for finalizers after every call, successful
                ' or not, so objects released during the build are finalized before returning.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                      ByVal updateValues As Boolean, _
                      ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

        Try
            ' Parameter definitions are built only once and kept for later internal validation.
            If Me.m_parameters Is Nothing Then
                Me.m_parameters = Me.ParameterInfo
            End If
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' The framework checks the values against the stored definitions; the result then goes
            ' to UpdateMessages before being returned.
            Dim retMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = Me.m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, retMessages)
            Return retMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Any exception during validation is turned into one error message holding the full
            ' exception text, so the tool dialog shows it instead of failing.
            Dim errMessages As IGPMessages = New GPMessages
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try
    End Function

    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        ' Start time in ticks for the optional debug timing messages; it is reset after each timed
        ' step.
        Dim dDebugCurT As Long = System.DateTime.Now.Ticks
        Dim pInParameterFC, pInParameterString As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim inGpValue As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim inFcString As String
        Try
            Me.m_parameters = paramvalues
            pInParameterFC = paramvalues.Element(Me.m_inFCIndex)
            inGpValue = Me.m_gpUtilities.UnpackGPValue(pInParameterFC)

            ' An empty input gives the "Invalid input feature class" error; a value that is
            ' neither a feature layer nor a feature class falls through with no message and no
            ' output.
            If Not inGpValue.IsEmpty Then
                If TypeOf inGpValue Is ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer _
                        Or TypeOf inGpValue Is ESRI.ArcGIS.Geodatabase.IDEFeatureClass Then


                    Dim pInFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
                    Dim pInLayer As ESRI.ArcGIS.Carto.IFeatureLayer
                    Dim pWorkspacePath, featureDatasetName As String
                    ' For a layer, the layer itself is kept for the copy, and the workspace path
                    ' gets the feature dataset name appended when the class sits in one.
                    If TypeOf inGpValue Is ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer Then

                        Dim pInClone As ESRI.ArcGIS.esriSystem.IClone = inGpValue
                        Dim pInFCGPValue As ESRI.ArcGIS.Geodatabase.IGPValue = pInClone.Clone

                        pInLayer = Me.m_gpUtilities.DecodeLayer(inGpValue)
                        pInFC = pInLayer.FeatureClass
                        pWorkspacePath = CType(pInFC, ESRI.ArcGIS.Geodatabase.IDataset).Workspace.PathName
                        If Not pInFC.FeatureDataset Is Nothing Then
                            featureDatasetName = pInFC.FeatureDataset.Name
                            pWorkspacePath = pWorkspacePath & "\" & featureDatasetName
                        End If


                    Else 'IDEFeatureClass
                        ' For a catalog path, inFcString keeps the full path, and the copy uses it
                        ' because pInLayer stays Nothing.
                        inFcString = inGpValue.GetAsText
                        If inGpValue.GetAsText.Contains("\") Then
                            Dim pFieldDe As ESRI.ArcGIS.Geodatabase.IDataElement
                            Try
                                ' Tries to open the path as a layer; any failure is caught and
                                ' treated as "no layer", which leads to the path trimming below.
                                pFieldDe = Me.m_gpUtilities.CreateDataElement(inGpValue.GetAsText, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, "")
                            Catch ex As Exception
                                pFieldDe = Nothing
                            End Try
                            If pFieldDe Is Nothing Then 'n0 layer found
                                inFcString = inGpValue.GetAsText
                                pWorkspacePath = inFcString
                                Dim FcStringArray() As String = pWorkspacePath.Split("\")
                                ' Removes the last path part and its separator:
                                ' "C:\d\db.gdb\fds\lines" becomes "C:\d\db.gdb\fds", kept as
                                ' featureDatasetName; the next line removes "fds" as well, giving
                                ' "C:\d\db.gdb".
                                pWorkspacePath = pWorkspacePath.Substring(0, pWorkspacePath.Length - FcStringArray(FcStringArray.Length - 1).Length - 1)
                                featureDatasetName = pWorkspacePath
                                pWorkspacePath = pWorkspacePath.Substring(0, pWorkspacePath.Length - FcStringArray(FcStringArray.Length - 2).Length - 1)
                            End If

                        End If

                    End If
                    'extend type
                    pInParameterString = paramvalues.Element(Me.m_inExtTypeIndex)
                    inGpValue = Me.m_gpUtilities.UnpackGPValue(pInParameterString)
                    If Not inGpValue.IsEmpty Then
                        Dim extendType As String
                        extendType = inGpValue.GetAsText
                        'extend_distance
                        pInParameterFC = paramvalues.Element(Me.m_inExtDistance)
                        ' Each later step runs only when the step before it has a non-empty value;
                        ' an empty extend type or distance produces its own error message.
                        inGpValue = Me.m_gpUtilities.UnpackGPValue(pInParameterFC)
                        If Not inGpValue.IsEmpty Then
                            Dim extendDistance As String
                            extendDistance = inGpValue.GetAsText
                            Dim pLinearUnit As ESRI.ArcGIS.Geodatabase.IGPLinearUnit
                            ' The distance value is a linear unit, so the number and its unit are
                            ' read separately; the raw text is also kept for DoExtend.
                            pLinearUnit = inGpValue
                            Dim d As Double = pLinearUnit.Value
                            Dim inUnits As ESRI.ArcGIS.esriSystem.esriUnits = pLinearUnit.Units

                            'get out put feature class
                            Dim pRPFeateClass As ESRI.ArcGIS.Geoprocessing.IGPParameter
                            Dim outFcString As String
                            If Not inGpValue.IsEmpty Then
                                pRPFeateClass = paramvalues.Element(Me.m_outFCIndex)
                                outFcString = Me.m_gpUtilities.UnpackGPValue(pRPFeateClass).GetAsText
                            End If


                            Dim pMsg As String
                            ' Bit test on the program debug level; timing messages appear only
                            ' when the DBG_MSG flag is set.
                            If (ApConfigBasic.ProgDebugLevel And ApConfigBasic.ApDebugLevel.DBG_MSG) = ApConfigBasic.ApDebugLevel.DBG_MSG Then
                                pMsg = "Done collecting inputs. ddt=" & ApConfigBasic.GetDSMsg(dDebugCurT)
                                If Not message Is Nothing Then
                                    message.AddMessage(pMsg)
                                Else
                                    ' When the framework supplied no message object, the text goes
                                    ' through the global program manager instead.
                                    ApConfigWork.pApProgMgr.pUtils.SetMsg(pMsg)
                                End If
                                dDebugCurT = System.DateTime.Now.Ticks
                            End If

                            Dim boolCopyStatus As Boolean
                            ' A layer input is copied as a layer, otherwise the catalog path is
                            ' copied; either way the extension below edits only the copy.
                            If Not pInLayer Is Nothing Then
                                boolCopyStatus = ApConfigGP.CopyFCGP(pInLayer, outFcString, Nothing)
                            Else
                                boolCopyStatus = ApConfigGP.CopyFCGP(inFcString, outFcString, Nothing)
                            End If

                            If Not message Is Nothing AndAlso _
                                (ApConfigBasic.ProgDebugLevel And ApConfigBasic.ApDebugLevel.DBG_MSG) = ApConfigBasic.ApDebugLevel.DBG_MSG Then
                                pMsg = "Done copy fc to " & outFcString & ". ddt=" & ApConfigBasic.GetDSMsg(dDebugCurT)
                                message.AddMessage(pMsg)
                                dDebugCurT = System.DateTime.Now.Ticks

                            End If
                            ' Only after a successful copy is the output opened, the distance
                            ' converted into its dataset units and the lines extended in place.
                            If boolCopyStatus Then
                                Dim pOutFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = Me.m_gpUtilities.OpenFeatureClassFromString(outFcString)
                                Dim inDistance As Double = GetDistanceInMapUnits(pOutFC, inUnits, d)
                                ' Receives the converted distance, the Start/End/All text, the
                                ' cancel tracker, the message sink and the original distance text.
                                ApConfigGP.DoExtend(pOutFC, extendType, inDistance, _
                                                    False, trackcancel, message, extendDistance)
                                Dim pOutputGPPara As ESRI.ArcGIS.Geoprocessing.IGPParameter
                                pOutputGPPara = paramvalues.Element(Me.m_outFCIndex)
                                Dim outGpValue As ESRI.ArcGIS.Geodatabase.IGPValue
                                ' Wraps the output path as a feature-layer value and packs it into
                                ' the output parameter so the framework sees the produced dataset.
                                outGpValue = Me.m_gpUtilities.CreateParameterValue(outFcString, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                                Me.m_gpUtilities.PackGPValue(outGpValue, pOutputGPPara)
                                ' Adds the result to the map only if the framework can add it and
                                ' the geoprocessor's add-outputs setting is on; the layer is named
                                ' after the output's alias.
                                If Me.m_gpUtilities.CanAddToMap AndAlso CType(Me.m_geoProcessor, ESRI.ArcGIS.Geoprocessing.IGeoProcessor).AddOutputsToMap Then
                                    Me.m_gpUtilities.AddToMap(outGpValue, pOutFC.AliasName, False, Nothing)
                                End If
                                pOutputGPPara.Value.SetAsText(outFcString)
                            Else
                                ' A failed copy stops the tool with an error and leaves the
                                ' extension unrun.
                                message.AddError(2, "Copy to " & outFcString & " failed.")
                            End If
                        Else
                            message.AddError(2, "invalid extend distance.")
                        End If
                    Else
                        message.AddError(2, "invalid extend type.")
                    End If
                End If
            Else
                message.AddError(2, "Invalid input feature class.")
            End If

        Catch ex As Exception
            ' The short message goes to the tool messages, the full stack trace to the log file.
            message.AddError(2, ex.Message)
            ApConfig.Write2Log(ex.ToString)
        End Try


        ' Runs whatever the outcome above; if the first cleanup call throws, it is retried with
        ' True and the exception is reported.
        Try
            Me.m_gpUtilities.CleanupEditSession(False)
        Catch ex As Exception
            Me.m_gpUtilities.CleanupEditSession(True)
            message.AddError(2, ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Converts a distance given in InUnit into the units of pFC's dataset. With the default d of 1
    ''' it returns the factor for one input unit. For example, with dUnitConv 0.3048 and d 30, dMeters
    ''' is 9.144; a dDatasetUnitConv of 1 leaves 9.144, and one of 0.3048 gives 30.
    ''' </summary>
    Shared Function GetDistanceInMapUnits(ByVal pFC As IFeatureClass, ByVal InUnit As ESRI.ArcGIS.esriSystem.esriUnits, Optional ByVal d As Double = 1) As Double
        ' Meters per one unit of the user's distance; it stays 1 for any unit not listed below.
        Dim dUnitConv As Double 'user defined distance to meter
        Dim pGeoD As IGeoDataset
        Dim dDatasetUnitConv As Double 'dataset unit to meter
        Dim dMeters As Double ' in user defined distance to dataset unit
        Dim dResult As Double 'inDistance  result in unit of dataset
        Try

            pGeoD = pFC
            ' Fills dDatasetUnitConv, which the variable's note describes as the dataset unit in
            ' meters; it is the divisor at the end.
            Call ApConfig.getDatasetLinearUnitConv(pGeoD, ApConfigBasic.OtherUnit.meter, dDatasetUnitConv)

            ' Each case inverts the meters-to-unit factor to get meters per input unit; yards are
            ' built from feet times three, so if Meter2OtherUnit(Foot) is 3.28084, dUnitConv is
            ' about 0.9144.
            Select Case InUnit
                Case ArcGIS.esriSystem.esriUnits.esriCentimeters
                    dUnitConv = 1 / ApConfigBasic.Meter2OtherUnit(ApConfigBasic.OtherUnit.centimeter)
                Case ArcGIS.esriSystem.esriUnits.esriMiles
                    dUnitConv = 1 / ApConfigBasic.Meter2OtherUnit(ApConfigBasic.OtherUnit.Mile)
                Case ArcGIS.esriSystem.esriUnits.esriMeters
                    dUnitConv = 1 / ApConfigBasic.Meter2OtherUnit(ApConfigBasic.OtherUnit.meter)
                Case ArcGIS.esriSystem.esriUnits.esriInches
                    dUnitConv = 1 / ApConfigBasic.Meter2OtherUnit(ApConfigBasic.OtherUnit.inch)
                Case ArcGIS.esriSystem.esriUnits.esriFeet
                    dUnitConv = 1 / ApConfigBasic.Meter2OtherUnit(ApConfigBasic.OtherUnit.Foot)
                Case ArcGIS.esriSystem.esriUnits.esriYards
                    dUnitConv = 1 / ApConfigBasic.Meter2OtherUnit(ApConfigBasic.OtherUnit.Foot) * 3
                ' Any unit not listed, including the unknown unit set as the tool's default, is
                ' taken as meters: 30 becomes 30 meters, which is about 98.4 in a dataset measured
                ' in feet.
                Case Else
                    dUnitConv = 1
            End Select

            'get distance by dataset unit.
            dMeters = d * dUnitConv
            ' Meters divided by meters per dataset unit gives dataset units; a dDatasetUnitConv of
            ' 0 would make this Double division return Infinity rather than throw.
            dResult = dMeters * (1 / dDatasetUnitConv)


        Catch ex As Exception
            ' On any failure the error is logged and passed on to the caller.
            ApConfig.Write2Log(ex.ToString)
            Throw
        End Try

        Return dResult

    End Function

    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                 ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                 ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                 ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)


    End Sub


    ''' <summary>
    ''' No custom renderer is supplied, so the framework draws outputs with its default.
    ''' </summary>
    Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function


    ''' <summary>
    ''' Leaves the messages from internal validation unchanged; only an exception while reading them
    ''' is logged.
    ''' </summary>
    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                         ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim pInParameterFC As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim inGpValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim workspacePath As String
            ' Keeps the latest values so later validation steps see the same array.
            Me.m_parameters = paramvalues

            pInParameterFC = paramvalues.Element(Me.m_inFCIndex)
            inGpValue = Me.m_gpUtilities.UnpackGPValue(pInParameterFC)

            If Not inGpValue.IsEmpty Then
                If TypeOf inGpValue Is ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer _
                        Or TypeOf inGpValue Is ESRI.ArcGIS.Geodatabase.IDEFeatureClass Then

                    ' Mirrors Execute's input handling, deriving a workspace path from a layer or
                    ' from a catalog path that cannot be opened as a layer.
                    If TypeOf inGpValue Is ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer Then

                        Dim pInClone As ESRI.ArcGIS.esriSystem.IClone = inGpValue
                        Dim pInFCGPValue As ESRI.ArcGIS.Geodatabase.IGPValue = pInClone.Clone

                        Dim pInLayer As ESRI.ArcGIS.Carto.IFeatureLayer
                        Dim pInFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
                        pInLayer = Me.m_gpUtilities.DecodeLayer(inGpValue)
                        pInFC = pInLayer.FeatureClass
                        workspacePath = CType(pInFC, ESRI.ArcGIS.Geodatabase.IDataset).Workspace.PathName

                    Else 'IDEFeatureClass
                        If inGpValue.GetAsText.Contains("\") Then
                            Dim pFieldDe As ESRI.ArcGIS.Geodatabase.IDataElement
                            Try
                                pFieldDe = Me.m_gpUtilities.CreateDataElement(inGpValue.GetAsText, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, "")
                            Catch ex As Exception
                                pFieldDe = Nothing
                            End Try
                            If pFieldDe Is Nothing Then 'n0 layer found
                                Dim inFcString As String = inGpValue.GetAsText
                                workspacePath = inFcString
                                Dim FcStringArray() As String = workspacePath.Split("\")
                                workspacePath = workspacePath.Substring(0, workspacePath.Length - FcStringArray(FcStringArray.Length - 1).Length - 1)
                                ' Same two trims as in Execute: "C:\d\db.gdb\fds\lines" loses
                                ' "lines" and then "fds", leaving "C:\d\db.gdb".
                                workspacePath = workspacePath.Substring(0, workspacePath.Length - FcStringArray(FcStringArray.Length - 2).Length - 1)
                            End If

                        End If

                    End If

                    'get out put feature class
                    Dim pRPFeateClass As ESRI.ArcGIS.Geoprocessing.IGPParameter
                    Dim RPGPVal As ESRI.ArcGIS.Geodatabase.IGPValue
                    ' Lets the shared helper derive the output's properties from the chosen input,
                    ' then packs the changed value back so the dialog shows it.
                    If Not inGpValue.IsEmpty Then
                        pRPFeateClass = paramvalues.Element(Me.m_outFCIndex)
                        RPGPVal = Me.m_gpUtilities.UnpackGPValue(pRPFeateClass)
                        ApConfigGP.UpdateOutputProperties(pEnvMgr, inGpValue, RPGPVal)
                        Me.m_gpUtilities.PackGPValue(RPGPVal, pRPFeateClass)

                    End If

                    pInParameterFC = paramvalues.Element(Me.m_inExtDistance)
                    inGpValue = Me.m_gpUtilities.UnpackGPValue(pInParameterFC)
                    If Not inGpValue.IsEmpty Then
                        Dim dd As Double
                        ' TryParse leaves dd at 0 when the text is not a plain number, so a value
                        ' such as "30 Meters" raises no exception here.
                        Double.TryParse(inGpValue.GetAsText, dd)
                    End If
                End If
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub


    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       ByVal updateValues As Boolean, _
                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages


    End Function


End Class
