' Exposes an area-outlet operation as an ArcGIS geoprocessing tool that works on area and junction
' feature layers. ParameterInfo builds an eight-entry parameter list and records each entry's
' position in the index fields. Validate, UpdateParameters and Execute read values back through
' those positions, so ParameterInfo must run first; Validate forces it when m_parameters is empty.
' Execute re-validates the inputs, fills missing Area or HydroJunction inputs from the configured
' default layers, and converts the flag and tolerance values. It then resolves the layers through
' the configuration, calls ArcHydroOp.StoreAreaOutletsByJunctionIntersect, and writes the Area
' path to the output parameter. The configuration state in m_apProgMgr, m_configNodeName and
' m_ahProjName is shared and is refreshed in both ParameterInfo and Execute.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' The geoprocessing framework asks this class for its parameter definitions, calls Validate (which
''' runs UpdateParameters and UpdateMessages) as values change, and finally calls Execute.
''' </summary>
Public Class AHStoreAreaOutletsbyJunctionIntersect
    Implements IGPFunction2

#Region "Class Members"
    ''' <summary>
    ''' Returned by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "StoreAreaOutletsbyJunctionIntersect_archydro.xml"
    ''' <summary>
    ''' Held as Long but returned through the Integer HelpContext property, so it is converted
    ''' implicitly on each read.
    ''' </summary>
    Private m_helpContextID As Long = 60020009
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, Execute and UpdateParameters dereference it
    ''' without a check, so they rely on ParameterInfo having run.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' First holds the definitions from ParameterInfo, but UpdateParameters replaces it with the
    ''' current values array, and every later InternalValidate call compares against whichever array
    ''' is stored.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As GeoProcessor
    ''' <summary>
    ''' Full path of the XML configuration file, set only when no program manager was found in the
    ''' map.
    ''' </summary>
    Dim m_ahdName As String
    ''' <summary>
    ''' Name of the current map element, set only when a program manager is found in the map; it
    ''' selects project-specific layer settings in the GetApLayer calls.
    ''' </summary>
    Dim m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml; the same field is passed to GetProgMgrInMap and every
    ''' GetApLayer call.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions in the array built by ParameterInfo: Area 0, HydroJunction 1, outlet in area 2,
    ''' outlet near boundary 3, search tolerance 4, compare edges 5, check edges 6, output 7; until
    ''' ParameterInfo runs they are all 0.
    ''' </summary>
    Private m_areaIndex As Integer
    Private m_outputAreaIndex As Integer
    Private m_hydroJunctionIndex As Integer

    Private m_searchToleranceIndex As Integer
    Private m_compareUpDownEdgesIndex As Integer
    Private m_checkEdgesInAreaIndex As Integer
    Private m_outletInAreaIndex As Integer
    Private m_outletNearBoundaryIndex As Integer
#End Region

#Region "Constructor"
    Public Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub
#End Region

#Region "Geoprocessing Function Definition"

    ''' <summary>
    ''' COM registration identifiers for the class, its interface and its events.
    ''' </summary>
    Public Const ClassId As String = "e5a25fe4-588b-4e1e-9fbf-13d31b2948d4"
    Public Const InterfaceId As String = "b3c6dc4b-316f-4584-9995-5927d3501e1c"
    Public Const EventsId As String = "aea990fa-eebc-4749-8df1-bae035e4dfae"


    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must match the name passed to GetFunctionName in FullName, or the factory lookup
            ' would not resolve this tool.
            Return "StoreAreaOutletsbyJunctionIntersect"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Store Area Outlets by Junction Intersect"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            'add the category and the function to create an IName object
            Dim factoryName As IGPFunctionFactory
            Dim functionName As IGPName
            Dim pName As IName

            factoryName = New AHGPFunctionFactory
            ' Looks the tool up by the same name that Name returns; the resulting IGPName is
            ' returned as IName by an interface cast.
            functionName = factoryName.GetFunctionName("StoreAreaOutletsbyJunctionIntersect")

            'QI for IName
            pName = functionName

            Return pName
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' No custom renderer, so the framework draws parameters its default way.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            ' Compiled help file that HelpContext points into.
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Nothing makes the framework use its standard tool dialog.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'Return the clsid of a custom dialog to be used to edit this gp tool
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            ' If any step throws, the error is logged and the property returns Nothing; the
            ' Finally block still runs in both cases.
            Try

                ' Created once and then kept in the field for Validate, UpdateParameters and
                ' Execute.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

                ' Uses the program manager attached to the current map when there is one;
                ' otherwise it loads the configuration XML from the application path.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml" 'get program name and file name
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)    'load xml configuration file
                Else
                    ' The map name becomes the project name that GetApLayer uses to pick
                    ' project-specific layer settings.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pArray As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParam As IGPParameterEdit3
                Dim pParamFC As IGPParameterEdit3
                Dim pAHGPFeatureLayer As ApLayer
                Dim stgPrj As String

                'first parameter is Area file 
                pParam = New GPParameter
                pParamFC = New GPParameter

                ' Fetches the configured Area layer for this project; stgPrj is passed along but
                ' its value is not read afterwards.
                pAHGPFeatureLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Area", stgPrj)
                ' The internal name in_area_features is what the search tolerance parameter later
                ' names in AddDependency.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pAHGPFeatureLayer, "in_area_features")

                pArray.Add(pParam)
                ' Each index must equal the position of the preceding Add; this is the first Add,
                ' so it is 0.
                m_areaIndex = 0

                'second parameter is HydroJunction file 
                pAHGPFeatureLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroJunction", stgPrj)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pAHGPFeatureLayer, "in_hydrojunction_features")

                pArray.Add(pParam)
                m_hydroJunctionIndex = 1

                ' Outlet within Area defaults to off.
                pParam = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("OUTLETINAREA_YES", "OUTLETINAREA_NO"), False, _
                        "outletinarea", "Outlet within Area")
                pArray.Add(pParam)
                m_outletInAreaIndex = 2


                ' 1 = 1 evaluates to True, so Outlet near Boundary defaults to on; Execute also
                ' treats an empty value as True, which keeps the two consistent.
                pParam = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("OUTLETNEARBOUNDARY_YES", "OUTLETNEARBOUNDARY_NO"), 1 = 1, _
                                "outletnearboundary", "Outlet near Boundary")

                pArray.Add(pParam)
                m_outletNearBoundaryIndex = 3

                'Outlet to area boundary search tolerance 
                pParam = ApConfigGP.GetGPParameterLinearUnit(esriUnits.esriUnknownUnits, 0, _
                                                             "search_tolerance", "Search Tolerance")
                pArray.Add(pParam)
                ' Declares the tolerance dependent on in_area_features, so the framework links it
                ' to the area input by that name.
                pParam.AddDependency("in_area_features")
                m_searchToleranceIndex = 4

                pParam = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("COMPAREUPDOWN_YES", "COMPAREUPDOWN_NO"), False, _
                    "compareupdownedges", "Compare Upstream Downstream Edges")
                pArray.Add(pParam)
                m_compareUpDownEdgesIndex = 5

                pParam = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("CHECKEDGESINAREA_YES", "CHECKEDGESINAREA_NO"), False, _
                "checkedgesinarea", "Check Edges within Area")
                pArray.Add(pParam)
                m_checkEdgesInAreaIndex = 6


                'last parameter is the output file
                pParamFC = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_area_features", _
                        "Output Area Feature Class")
                pArray.Add(pParamFC)
                m_outputAreaIndex = 7

                ' Eight entries, in the order recorded by the index fields.
                Return pArray

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Forces a collection and waits for finalizers so objects created above are
                ' released before the property returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' The first Validate call populates the definitions by calling ParameterInfo.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo ' Validate will force the paramterInfo to populate
            End If

            If updateValues Then
                ' UpdateParameters also overwrites m_parameters with paramvalues.
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, _
                                                                   paramvalues, updateValues, _
                                                                    True, envMgr)
            ' UpdateMessages sees the internal validation result; the messages it receives are
            ' returned unchanged.
            UpdateMessages(paramvalues, envMgr, msgs)

            Return msgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' On an exception a fresh message set holding one error with the exception text is
            ' returned, so the caller still receives a result.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Try
            ' Validates again without updating values, because the user may run the tool with
            ' inputs that failed earlier.
            Dim pMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, _
                                                                  False, envMgr)

            Dim parametersHaveErrors As Boolean = False

            If pMsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                parametersHaveErrors = True
            End If

            ' Resolves the configuration again, so the default layers used below follow the
            ' current map.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml" 'get program name and file name
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)    'load xml configuration file
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If


            
            'We need to fill some of the parameters here to create all the necessary dependencies

            If pMsgs.GetMessage(m_areaIndex).IsError Then
                ' When the Area input fails validation, its value is replaced by the configured
                ' Area layer, and the flag is set so the whole set is validated again.
                Dim gpParamAreaFile As IGPParameter = paramvalues.Element(m_areaIndex)
                m_gpUtilities.UnpackGPValue(gpParamAreaFile)
                Dim pAHGPFeatureLayer As ApLayer
                Dim stgLayer As String
                Dim pGPVAreaFile As IGPValue

                pAHGPFeatureLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Area", stgLayer)
                pGPVAreaFile = ApConfigGP.GPValueFromApLayer(stgLayer, pAHGPFeatureLayer)
                m_gpUtilities.PackGPValue(pGPVAreaFile, gpParamAreaFile)
                ' Set even if nothing else failed; here the flag only means that a revalidation is
                ' needed.
                parametersHaveErrors = True
            End If

            ' Same fallback for the HydroJunction input, using the configured HydroJunction layer.
            If pMsgs.GetMessage(m_hydroJunctionIndex).IsError Then
                Dim gpParamHydroJunctionFile As IGPParameter = paramvalues.Element(m_hydroJunctionIndex)
                m_gpUtilities.UnpackGPValue(gpParamHydroJunctionFile)
                Dim pAHGPFeatureLayer As ApLayer
                Dim stgLayer As String
                Dim pGPVHydroJunctionFile As IGPValue

                pAHGPFeatureLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroJunction", stgLayer)
                pGPVHydroJunctionFile = ApConfigGP.GPValueFromApLayer(stgLayer, pAHGPFeatureLayer)
                m_gpUtilities.PackGPValue(pGPVHydroJunctionFile, gpParamHydroJunctionFile)
                parametersHaveErrors = True
            End If

            'also at present an output file is not set, but is created automatically

            If parametersHaveErrors Then
                ' Revalidates so the substituted default layers are judged, rather than the
                ' original failing values.
                pMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, _
                                                       envMgr)
            End If


            ' Reset, because from here on the flag means an input is still invalid after the
            ' fallback.
            parametersHaveErrors = False


            ' Both inputs are checked before exiting, so one run can report both errors.
            If pMsgs.GetMessage(m_areaIndex).IsError Then
                message.AddError(2, "in_area_features not defined properly.")
                parametersHaveErrors = True
            End If

            If pMsgs.GetMessage(m_hydroJunctionIndex).IsError Then
                message.AddError(2, "in_hydrojunction_features not defined properly.")
                parametersHaveErrors = True
            End If

            If parametersHaveErrors Then
                ' Stops without running the operation; the errors are already in message.
                Exit Sub
            End If


            Dim gpParamArea As IGPParameter = paramvalues.Element(m_areaIndex)
            ' The unpacked values are later stored in htFeatureLayers under the layer tag names.
            Dim gpvarea As IGPValue = m_gpUtilities.UnpackGPValue(gpParamArea)

            Dim gpParamHydroJunction As IGPParameter = paramvalues.Element(m_hydroJunctionIndex)
            Dim gpvHydroJunction As IGPValue = m_gpUtilities.UnpackGPValue(gpParamHydroJunction)


            'first the outletinarea boolean
            Dim gpparamoutletinarea As IGPParameter = paramvalues.Element(m_outletInAreaIndex)
            Dim gpvoutletinarea As IGPValue = m_gpUtilities.UnpackGPValue(gpparamoutletinarea)
            Dim boolOutletInArea As Boolean
            ' Empty gives False and only the text "true" gives True; for example, a value whose
            ' text is "false" leaves the flag off.
            If gpvoutletinarea.IsEmpty Then
                boolOutletInArea = False
            ElseIf gpvoutletinarea.GetAsText = "true" Then
                boolOutletInArea = True
            Else
                boolOutletInArea = False
            End If

            Dim gpparamoutletnearboundary As IGPParameter = paramvalues.Element(m_outletNearBoundaryIndex)
            Dim gpvoutletnearboundary As IGPValue = m_gpUtilities.UnpackGPValue(gpparamoutletnearboundary)
            Dim boolOutletNearBoundary As Boolean

            ' Unlike the other flags, an empty value gives True here, matching the parameter's
            ' default of on.
            If gpvoutletnearboundary.IsEmpty Then
                boolOutletNearBoundary = True
            ElseIf gpvoutletnearboundary.GetAsText = "true" Then
                boolOutletNearBoundary = True
            Else
                boolOutletNearBoundary = False
            End If

            Dim pSearchToleranceParameter As IGPParameter
            Dim pSearchToleranceValue As IGPValue
            Dim pGPlinearUnit As ESRI.ArcGIS.Geodatabase.IGPLinearUnit
            Dim strUnits As String
            Dim dblLinearUnit As Double

            Dim gpparamcomupdownedges As IGPParameter
            Dim gpvcomupdownedges As IGPValue
            Dim gpparamcheckedges As IGPParameter
            Dim gpvcheckedges As IGPValue
            'set the other parameters

            If boolOutletInArea = False Or boolOutletNearBoundary = True Then

                ' The tolerance is read only when near boundary is on; otherwise dblLinearUnit
                ' stays 0 and strUnits stays Nothing when both are passed to the operation.
                If boolOutletNearBoundary = True Then
                    pSearchToleranceParameter = paramvalues.Element(m_searchToleranceIndex)
                    pSearchToleranceValue = m_gpUtilities.UnpackGPValue(pSearchToleranceParameter)

                    Try
                        ' Casting to IGPLinearUnit throws if the value is not a linear unit; the
                        ' Catch then reports an error and ends Execute.
                        pGPlinearUnit = pSearchToleranceValue
                        ' The enum value is turned into its numeric string and compared with the
                        ' numeric strings of esriMeters and esriFeet; for example, a tolerance in
                        ' meters yields "Meters", while any other unit yields a warning and
                        ' "Unknown" with the value unchanged.
                        strUnits = CStr(pGPlinearUnit.Units)
                        dblLinearUnit = pGPlinearUnit.Value()

                        Select Case strUnits
                            Case CStr(esriUnits.esriMeters) : strUnits = "Meters"
                            Case CStr(esriUnits.esriFeet) : strUnits = "Feet"
                            Case Else
                                message.AddWarning("Unit conversion only performed for Meters and Feet.")
                                strUnits = "Unknown"
                        End Select
                    Catch ex As Exception
                        message.AddError(2, "Search tolerance not correctly specified " & pSearchToleranceValue.GetAsText)
                        Exit Sub
                    End Try

                End If
            End If

            ' These two flags are read whatever the other options are.
            gpparamcomupdownedges = paramvalues.Element(m_compareUpDownEdgesIndex)
            gpvcomupdownedges = m_gpUtilities.UnpackGPValue(gpparamcomupdownedges)

            gpparamcheckedges = paramvalues.Element(m_checkEdgesInAreaIndex)
            gpvcheckedges = m_gpUtilities.UnpackGPValue(gpparamcheckedges)

            Dim boolCompareUpDownEdges As Boolean
            Dim boolCheckEdgesinArea As Boolean

            ' Empty or anything but the text "true" leaves the comparison of upstream and
            ' downstream edges off.
            If gpvcomupdownedges.IsEmpty Then
                boolCompareUpDownEdges = False
            ElseIf gpvcomupdownedges.GetAsText = "true" Then
                boolCompareUpDownEdges = True
            Else
                boolCompareUpDownEdges = False
            End If

            ' Same rule for checking edges within the area.
            If gpvcheckedges.IsEmpty Then
                boolCheckEdgesinArea = False
            ElseIf gpvcheckedges.GetAsText = "true" Then
                boolCheckEdgesinArea = True
            Else
                boolCheckEdgesinArea = False
            End If

            Dim strDebugMode As String = ApConfigBasic.ProgDebugLevel

            Dim msg As String

            ' htFeatureLayers maps each layer tag to its unpacked input value, and apLayersIn
            ' describes the fields each layer is expected to carry; GetApLayersByGPValueCollection
            ' pairs the two by tag.
            Dim htFeatureLayers As Hashtable = New Hashtable
            Dim apLayersIn As ApLayers = New ApLayers
            Dim pApLayer As ApLayer = apLayersIn.Create("Area", True)
            Dim pApfields As ApFields
            Dim pApField As ApField

            pApfields = pApLayer.Fields
            ' HYDROID is registered with the has flag on the Area layer.
            pApField = pApfields.Create("HYDROID", ApField.ApFieldMustExist.has)
            pApfields.Add(pApField, pApField.TagName)
            ' JUNCTIONID is registered with the Missing flag, unlike HYDROID.
            pApField = pApfields.Create("JUNCTIONID", ApField.ApFieldMustExist.Missing)
            pApfields.Add(pApField, pApField.TagName)

            apLayersIn.Add(pApLayer, pApLayer.TagName)
            htFeatureLayers.Add(pApLayer.TagName, gpvarea)

            ' The junction layer is described by HYDROID alone.
            pApLayer = apLayersIn.Create("HydroJunction", True)
            pApfields = pApLayer.Fields
            pApField = pApfields.Create("HYDROID", ApField.ApFieldMustExist.has)
            pApfields.Add(pApField, pApField.TagName)

            apLayersIn.Add(pApLayer, pApLayer.TagName)
            htFeatureLayers.Add(pApLayer.TagName, gpvHydroJunction)

            Dim pApLayers As ApLayers
            ' msg starts as Nothing, which Visual Basic compares as equal to "", so only a
            ' non-empty text set by this call counts as a failure.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayersIn, _
                htFeatureLayers, msg)

            If msg <> "" Then
                message.AddError(2, msg)
                Exit Sub
            End If


            ' The operation receives the resolved layers, the four flags, the tolerance value and
            ' unit name, the debug level, the cancel tracker and the message list, and it reports
            ' a failure through msg.
            ESRI.PRIREFEN.ApHydro.ArcHydroOp.StoreAreaOutletsByJunctionIntersect(pApLayers, boolOutletInArea, boolOutletNearBoundary, dblLinearUnit, strUnits, _
                 boolCompareUpDownEdges, boolCheckEdgesinArea, ApConfigBasic.ProgDebugLevel, trackcancel, message, msg)

            If msg <> "" Then
                message.AddError(2, msg)
                Exit Sub
            End If


            Dim pfc As ApLayer
            ' After the operation the Area layer's feature class path is written to the Area input
            ' and to the derived output, so both refer to the same data.
            pfc = pApLayers.GetApLayerByTagName("Area")

            'if the function is successful then set output value and add to display
            gpParamArea.Value.SetAsText(pfc.FullDataPathFC)

            ' The output shows the feature class that the operation worked on.
            Dim gpParamoutputarea As IGPParameter = paramvalues.Element(m_outputAreaIndex)
            gpParamoutputarea.Value.SetAsText(pfc.FullDataPathFC)


        Catch ex As Exception
            ' Any exception becomes a tool error with its full text, rather than propagating to
            ' the framework.
            message.AddError(2, ex.ToString)
            Exit Sub
        End Try

    End Sub


    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    'Automatic updates to the parameter values.
    '
    ' Called when a parameter has been changed
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Stores the current values; Validate then passes this array to InternalValidate in
            ' place of the original definitions.
            m_parameters = paramvalues

            'get the apLayers from the input parameter
            Dim pParam As IGPParameter
            Dim pGPVal As IGPValue

            Dim pApLayersExist As ApLayers
            Dim pApLayerExist As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField
            pApLayersExist = New ApLayers
            ' Describes the Area layer with a JUNCTIONID field; this descriptor is used to
            ' describe the output's fields.
            pApLayerExist = pApLayersExist.Create("Area", True)
            pApFields = pApLayerExist.Fields

            pApField = pApFields.Create("JUNCTIONID", ApField.ApFieldMustExist.Missing)
            pApFields.Add(pApField, pApField.TagName)

            pApLayersExist.Add(pApLayerExist, pApLayerExist.TagName)


            'get Area input param
            pParam = paramvalues.Element(m_areaIndex)
            pGPVal = m_gpUtilities.UnpackGPValue(pParam)

            ' The output description is refreshed only when an Area input is present; with no
            ' input the output stays as it was.
            If pGPVal.IsEmpty = False Then
                Dim gpParamAreaOutput As IGPParameter
                gpParamAreaOutput = paramvalues.Element(m_outputAreaIndex)
                pApLayerExist = pApLayersExist.GetApLayerByTagName("Area")
                ' The configured Area layer and the descriptor together define the output's
                ' fields, and UpdateOutputDETableWithInput then relates the output to the input
                ' parameter.
                Dim pApLayerOut As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayerExist.TagName)
                ApConfigGP.UpdateGPParameterWithFields(gpParamAreaOutput, pApLayerExist, pApLayerOut)
                ApConfigGP.UpdateOutputDETableWithInput(pParam, gpParamAreaOutput)

                Dim pInputGPVal As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
                Dim gpvOut As IGPValue = m_gpUtilities.UnpackGPValue(gpParamAreaOutput)

                ' Applies the environment settings to the output value before packing it back into
                ' the output parameter.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pInputGPVal, gpvOut)
                m_gpUtilities.PackGPValue(gpvOut, gpParamAreaOutput)
            End If

            Exit Sub

        Catch ex As Exception
            ' Errors are only logged, so validation continues with whatever values were already
            ' updated.
            ApConfig.Write2Log(ex.ToString)
        End Try

    End Sub

    ' Called after returning from the internal validate routine.
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            ' Returns early when validation found errors; otherwise the messages are also left as
            ' they are.
            Dim paramError As Boolean = Messages.IsError

            If paramError Then
                Exit Sub
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

#End Region

End Class
