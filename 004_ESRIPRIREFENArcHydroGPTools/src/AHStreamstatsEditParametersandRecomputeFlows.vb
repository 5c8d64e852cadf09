' Implements a geoprocessing tool that takes a Streamstats flows XML, applies user-entered values
' to the basin characteristics stored on each scenario's NSSproject region elements, and passes
' the edited file on for flow recomputation and an HTML report. ParameterInfo builds the five tool
' parameters and records their positions. Validate caches that array and the GP utilities object,
' and Execute then reads values by those positions, so ParameterInfo must have run before Execute.
' Execute copies the input XML to the output path and strips each scenario down to its NSSproject
' element. It then rewrites the edited attributes, saves the file, and hands paths and region
' flags to ExtractParams.doRecomputeFlows through one hashtable. GetParametersfromXML separately
' reads every region attribute of a flows XML into a table from name to value.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.IO
Imports System.Xml
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.RasterHelper
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.WshpTools


Partial Public Class AHStreamstatsEditParametersandRecomputeFlows
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    Public Const ClassId As String = "d71e0205-3d60-4462-b06c-01293c48017d"
    Public Const InterfaceId As String = "2fd38355-a736-4e00-b842-6006fd34a229"
    Public Const EventsId As String = "a1fbb9b7-4675-48dc-a66d-25abf3b63e7e"

    'local variables for the component category registration function
    Private m_metaDataFile As String = "StreamstatsEditEditParametersandRecomputeFlows_archydro.xml"
    ''' <summary>
    ''' Returned unchanged by HelpContext and used together with the help file name returned by
    ''' HelpFile.
    ''' </summary>
    Private m_helpContextID As Long = 60060507

    'local variables to hold function parameters
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Cached parameter definitions from ParameterInfo; Validate fills it on first use and Execute
    ''' passes it to InternalValidate, so Execute assumes Validate has already run.
    ''' </summary>
    Private m_parameters As IArray

    'system variables to initialize the access to Arc Hydro project 
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Starts as Nothing and is passed to GetProgMgrInMap on each lookup; it is only set from
    ''' LoadXml when no manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under the application path, set only when a new manager has
    ''' to be created.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name taken from the manager found in the current map; not set when the manager
    ''' is created from the XML file instead.
    ''' </summary>
    Private m_ahProjName As String
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    'indexes of parameters
    Private m_xmlconfigfileIndex As Integer
    ''' <summary>
    ''' Positions of each parameter in the array built by ParameterInfo; Execute reads paramvalues
    ''' by these numbers, so they must stay in step with the order of the Add calls there.
    ''' </summary>
    Private m_flowsxmlIndex As Integer
    Private m_paramsIndex As Integer
    Private m_inputflowXML As String
    Private m_editedflowsXMLIndex As Integer
    Private m_outhtmfileIndex As Integer

    Public Sub New()
        ' One geoprocessor instance is created per tool object.
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    End Sub

#Region "IGPFunction2 Members"
    '
    ' Summary: Returns the name of the function (used by ArcObjects)
    ' 
    ' Returns: System.String
    Public ReadOnly Property Name() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' This string is also the key FullName uses to look the function up in the factory, so
            ' the two must match the factory's registration.
            Return "StreamstatsEditParametersandRecomputeFlows"
        End Get
    End Property

    '
    ' Summary: Returns the human readable name of this function
    ' 
    ' Returns: System.String
    Public ReadOnly Property DisplayName() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Streamstats Edit Parameters and Recompute Flows"
        End Get
    End Property

    '
    ' Summary: Opens a the name space of the function.
    '
    ' Returns: ESRI.ArcGIS.esriSystem.IName
    '
    ' Remarks:  This is typically something like toolboxname that the Function are stored in.
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            ' The name object comes from the project's function factory, keyed by Name, rather
            ' than being built here.
            Return CType(factory.GetFunctionName(Me.Name), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    '
    ' Summary: Returns the Renderer for the specific parameter.  Allows the user to specify the
    '  renderer used in the viewer.
    ' 
    ' Parameters:
    '   pParam:
    '
    ' Returns: System.Object
    '
    ' Remarks:  If you want the viewer to use the layer/layers remaining as parameter values, 
    ' return an object that implements ESRI.ArcGIS.Carto.IFeatureRenderder.  If you aren't doing
    ' opperation that work with layer(s) or you want the viewer to use the default renderer, return nothing.
    ' 
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' Return Nothing to instruct the viewer (i.e. Arcmap) to use the default renderer
        Return Nothing
    End Function

    '
    ' Summary: Gets the HelpContext ID referencing a topic within a Help file.
    ' 
    ' Parameters:
    '   HelpContext:
    '
    ' Returns: System.Integer
    Public ReadOnly Property HelpContext() As System.Int32 Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    '
    ' Summary: Gets the Help file associated with this function.
    ' 
    ' Parameters:
    '   HelpFile:
    '
    Public ReadOnly Property HelpFile() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    '
    ' Summary: Checks if the function is licensed for the call process
    '
    ' Returns: System.Boolean
    Public Function IsLicensed() As System.Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' No license is checked here; the Spatial Analyst check happens at the start of Execute
        ' instead.
        Return True
    End Function

    '
    ' Summary: Gets the metadata file associated with the function.
    '
    ' Returns: System.String
    '
    ' Remarks:  This should be gp_function.xml that is compatible with the Esri supplied 
    ' metadata editor.  This file needs to be at the same directory level as the dll.
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    '
    ' Summary: This is NOT used for tool dialogs in ArcCatalog and ArcMap, 
    ' and it will NOT be used in ArcGIS Pro. 
    '
    ' Returns: ESRI.ArcGIS.esriSystem.UID
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'Does not use the tool dialog approach
            Return Nothing
        End Get
    End Property

    '
    ' Summary: Displays the GUI
    '
    ' Returns: ESRI.ArcGIS.esriSystem.IArray
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            ' Builds the parameter list in a fixed order and also resolves the Arc Hydro program
            ' manager as a side effect. If anything throws, the exception is logged and the
            ' property returns Nothing, because no Return is reached.
            Try
                ' The GP utilities object is created lazily and then reused by Validate and
                ' Execute.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
                End If

                ' Prefers a manager attached to the current map. Otherwise it loads the tool
                ' configuration from the application folder and keeps the node name that LoadXml
                ' returns, so later calls pass that name back to GetProgMgrInMap.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                'build output data
                Dim parameterArray As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()

                Dim inputFeatureClass As IGPParameterEdit3 = New GPParameterClass()

                Dim outputFeatureClass As IGPParameterEdit3 = New GPParameterClass()


                Dim InputParameterType As IGPFileDomain

                'in_flowxml
                InputParameterType = New GPFileDomainClass()
                ' This xml-only file domain is shared by the input flows file, the output flows
                ' file and the optional configuration file.
                InputParameterType.AddType("xml")
                inputFeatureClass = ApConfigGP.GetGPParameterFile(InputParameterType, "", "in_flowxml", "Input Flows XML File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(inputFeatureClass)
                ' Index 0: path of the source flows XML, which Execute only reads and never
                ' overwrites.
                m_flowsxmlIndex = 0

                'input_parameters
                inputFeatureClass = ApConfigGP.GetGPParameterString("", "input_parameters", "Input Parameters", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(inputFeatureClass)
                m_paramsIndex = 1

                'out_editedflowxml
                outputFeatureClass = ApConfigGP.GetGPParameterFile(InputParameterType, "", "out_editedflowxml", "Output Flows XML File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(outputFeatureClass)
                m_editedflowsXMLIndex = 2

                'out_flowhtm
                Dim pInputParameterType As IGPFileDomain = New GPFileDomainClass()
                ' A separate domain restricts the report output to htm files.
                pInputParameterType.AddType("htm")
                outputFeatureClass = ApConfigGP.GetGPParameterFile(pInputParameterType, "", "out_flowhtm", "Output Flows Report htm File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(outputFeatureClass)
                m_outhtmfileIndex = 3

                'in_xmlconfig
                inputFeatureClass = ApConfigGP.GetGPParameterFile(InputParameterType, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameterArray.Add(inputFeatureClass)
                ' Index 4 is the only optional parameter; Execute treats an empty value as "no
                ' configuration file".
                m_xmlconfigfileIndex = 4

                '
                ' Return the completed parameter array
                '
                Return parameterArray


            Catch e As Exception

                ApConfig.Write2Log(e.ToString, False, -1, True, "", Nothing)

            Finally
                ' Forces a full collection and waits for finalizers each time the property is
                ' read, whether or not it succeeded.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    '
    ' Summary: Called to validate the tools parameter information (Always called before execute).
    '
    ' Parameters:
    '   paramvalues:
    '   updateValues:
    '   envMgr:
    '
    ' Returns: ESRI.ArcGIS.Geodatabase.IGPMessages

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As System.Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        ' On an exception the error is logged and returned as an error message.
        Try

            ' The first call builds and caches the parameter definitions, which also sets the
            ' index fields that Execute relies on.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            '
            ' Update the parameters if flagged
            '
            If updateValues Then
                ' Value updates are delegated to UpdateParameters only when the framework asks for
                ' them.
                Me.UpdateParameters(paramvalues, envMgr)
            End If

            'Spatial Analyst license check is done in execute so validate does not write messages
            '
            ' internal validation
            '
            Dim errorMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Me.UpdateMessages(paramvalues, envMgr, errorMessages)

            Return errorMessages

        Catch e As Exception

            ApConfig.Write2Log(e.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Any failure comes back as a single error message with code 2, after the full
            ' exception text is written to the log.
            errMsgs.AddError(2, e.Message)
            Return errMsgs

        End Try

    End Function

    '
    'Summary: Called when the GP tool is executed
    '
    ' Parameters:
    '   paramvalues:
    '   TrackCancel:
    '   envMgr:
    '   message:
    '
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim errMsg As String
        Dim pSR As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim XmlDoc As XmlDocument

        Try
            'Test for a Spatial Analyst Extension License
            RasterHelper.CheckSpatialAnalystLicense(errMsg)
            ' An empty errMsg means the Spatial Analyst license is available. Any text stops the
            ' tool before files are touched.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            'get parameters
            Dim Results As IGPMessages
            ' Uses the m_parameters cached by Validate; if Validate has not run, this is Nothing.
            Results = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            'System variables to initialize access to an Arc Hydro project
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            ' Same manager resolution as in ParameterInfo, repeated because Execute can run on a
            ' fresh object state.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Results.GetMessage(0)

            'input flows xml
            Dim varflowxml As IGPParameter = paramvalues.Element(m_flowsxmlIndex)
            Dim flowxmlpath As String = m_gpUtilities.UnpackGPValue(varflowxml).GetAsText

            Dim varEditedflowsxmlfile As IGPParameter = paramvalues.Element(m_editedflowsXMLIndex)
            Dim editedflowsxmlfile As String = m_gpUtilities.UnpackGPValue(varEditedflowsxmlfile).GetAsText


            Dim varhtmfile As IGPParameter = paramvalues.Element(m_outhtmfileIndex)
            Dim outhtmfile As String = m_gpUtilities.UnpackGPValue(varhtmfile).GetAsText

            Dim varconfig As IGPParameter = paramvalues.Element(m_xmlconfigfileIndex)
            Dim xmlconfigfile As IGPValue = m_gpUtilities.UnpackGPValue(varconfig)

            Dim configfile As String
            ' A configuration file is applied only when the optional parameter is non-empty. Its
            ' node name then becomes the current config node, which takes priority over the one
            ' from ArcHydroTools.xml.
            If Not xmlconfigfile.IsEmpty AndAlso xmlconfigfile.GetAsText() <> "" Then
                configfile = xmlconfigfile.GetAsText()
                ApConfig.initConfig(configfile, False, "Ap", 0, "")
                Dim UID As String = ApConfigWork.GetConfigNodeName(configfile)
                ApConfig.ConfigNodeName("") = UID
            End If
            ' Falls back to the node name obtained while resolving the program manager when no
            ' configuration set one.
            If ApConfig.ConfigNodeName("") = "" Then
                ApConfig.ConfigNodeName("") = m_configNodeName
            End If

            Dim varparams As IGPParameter = paramvalues.Element(m_paramsIndex)
            Dim parametervalueslist As String = m_gpUtilities.UnpackGPValue(varparams).GetAsText()

            ' An empty edit list ends the tool with an error before the output file is created.
            If parametervalueslist = "" Then
                message.AddError(2, "There is no valid parameter that can be computed.")
                Return
            End If

            'need outside of regions loop
            Dim paramValuesHashtable As System.Collections.Hashtable
            paramValuesHashtable = New Hashtable
            Dim parameters() As String
            ' Parsing example: "DRNAREA 12.4;PRECIP 30" gives DRNAREA=12.4 and PRECIP=30. An entry
            ' such as "A B C", or the empty piece left by a trailing ";", does not split into
            ' exactly two parts and is dropped silently.
            parameters = parametervalueslist.Split(";")
            Dim ii As Integer
            For ii = 0 To parameters.Length - 1
                Dim pair() As String
                pair = parameters(ii).Split(" ")

                If pair.Length = 2 Then
                    ApConfigBasic.HashtableAddValue(paramValuesHashtable, pair(0), pair(1), False)
                End If
            Next
            ' Fails when the string held text but no entry parsed into a name and value pair.
            If paramValuesHashtable.Count = 0 Then
                message.AddError(2, "There is no valid parameter/value pair passed as input parameters string.")
                Return
            End If

            'first copy the input XML to the output file
            Dim XMLDoc1 As XmlDocument
            ' Loads and re-saves the input so the output path starts as a full copy. XMLDoc1 stays
            ' unmodified and is used later to query the original regions.
            XMLDoc1 = New XmlDocument()
            XMLDoc1.Load(flowxmlpath)
            XMLDoc1.Save(editedflowsxmlfile)

            XmlDoc = New XmlDocument
            ' The copy is reloaded as the working document; every edit below goes into XmlDoc, and
            ' XmlDoc is what gets saved over the copy.
            XmlDoc.Load(editedflowsxmlfile)

            Dim ParamsNotToDisplay As System.Collections.Hashtable = New Hashtable

            'get input flow xml for changed params
            Dim FlowXmlElem2Params As XmlElement
            ' Collects the names of parameters flagged displayparam='0' in any region of any
            ' scenario; an edited parameter is taken off this list later so the report will show
            ' it.
            Dim FlowXmlElemList As XmlNodeList = XmlDoc.SelectNodes("Streamstats/STREAMFLOWS/STREAMFLOW/REGIONS/REGION/PARAMETERS/PARAMETER[@displayparam='0']")
            If Not FlowXmlElemList Is Nothing Then
                For Each FlowXmlElem2Params In FlowXmlElemList
                    ApConfigBasic.HashtableAddValue2(ParamsNotToDisplay, FlowXmlElem2Params.GetAttribute("name"), FlowXmlElem2Params.GetAttribute("name"), False)
                Next
            End If

            'get flow xml for scenario
            Dim FlowXmlElem As XmlElement
            Dim flowXMLList As XmlNodeList
            Dim NSScenarioXMLHash As New Hashtable
            flowXMLList = XmlDoc.SelectNodes("Streamstats/STREAMFLOWS")     ' element
            For Each FlowXmlElem In flowXMLList
                Dim NSRegionNodeList As XmlNodeList = FlowXmlElem.ChildNodes    ' allowMultiple="true"
                ' Each child of STREAMFLOWS is treated as one scenario, identified by its name
                ' attribute.
                For Each NSRegionNode As XmlElement In NSRegionNodeList
                    Dim scenarionames As String = NSRegionNode.GetAttribute("name")
                    Dim FlowXmlPieceHashTable As New Hashtable
                    Dim ChildNodeList As XmlNodeList = NSRegionNode.ChildNodes
                    For Each ChildNode As XmlElement In ChildNodeList
                        ' The NSSproject markup is kept as text per scenario for analysis. Every
                        ' other child, such as REGIONS, is gathered for removal.
                        If ChildNode.Name = "NSSproject" Then
                            Dim flowNSSprojXML As String = ChildNode.OuterXml
                            ApConfigBasic.HashtableAddValue(NSScenarioXMLHash, scenarionames, flowNSSprojXML, True)
                        Else
                            ApConfigBasic.HashtableAddValue(FlowXmlPieceHashTable, scenarionames & "-" & ChildNode.Name, ChildNode, False)
                        End If

                    Next
                    ' delete all but NSSproject
                    If FlowXmlPieceHashTable.Count > 0 Then
                        ' Removal happens after the loop because deleting from a live ChildNodes
                        ' list while enumerating it would shift positions and skip nodes. The
                        ' saved output therefore keeps only the NSSproject under each scenario.
                        For Each ChildNode As XmlElement In FlowXmlPieceHashTable.Values
                            NSRegionNode.RemoveChild(ChildNode)
                        Next
                        FlowXmlPieceHashTable.Clear()
                    End If
                Next
            Next
            ' reconstruct NSS project xml
            Dim haveMultiRegion As Boolean = False

            Dim scenarioundefinedregionHashtable2file As System.Collections.Hashtable = New Hashtable
            Dim scenarioundefinedregOnlyHashtable2file As System.Collections.Hashtable = New Hashtable

            For Each scenarioname As String In NSScenarioXMLHash.Keys
                Dim haveundefinedreg As Boolean = False
                Dim hasundefinedregiononlyonce As Boolean = False
                Dim applyparams As Boolean = True
                ' Reset for each scenario, so one scenario's multi-region state does not carry
                ' into the next.
                haveMultiRegion = False

                Dim NSSprojectxml As String = NSScenarioXMLHash.Item(scenarioname)
                Dim tmpXmlDoc As New XmlDocument
                ' A separate document is parsed from the stored markup so region counts can be
                ' read without touching the working document.
                tmpXmlDoc.LoadXml(NSSprojectxml)

                ' get region elements from the XML
                Dim NSSRegionXMLNodelist As XmlNodeList = tmpXmlDoc.SelectNodes("NSSproject/NSSScenario/NSSRegion")

                'if the NSSproject has > 1 regions
                If Not NSSRegionXMLNodelist Is Nothing AndAlso NSSRegionXMLNodelist.Count > 1 Then
                    haveMultiRegion = True
                End If

                Dim thestatsflowselement As XmlElement

                ' The check runs on the untouched original because the REGIONS elements have
                ' already been removed from XmlDoc. Scenario names are placed directly inside the
                ' XPath string.
                If Not XMLDoc1.SelectSingleNode("Streamstats/STREAMFLOWS/STREAMFLOW[@name='" & scenarioname & "']/REGIONS/REGION[@name='Undefined Region']") Is Nothing Then
                    haveundefinedreg = True
                    ApConfigBasic.HashtableAddValue(scenarioundefinedregionHashtable2file, scenarioname, haveundefinedreg, True)

                    'check if the flowxml has only 1 region and it is an undefined region
                    If XMLDoc1.SelectNodes("Streamstats/STREAMFLOWS/STREAMFLOW[@name='" & scenarioname & "']/REGIONS/REGION").Count = 1 Then
                        hasundefinedregiononlyonce = True
                        ApConfigBasic.HashtableAddValue(scenarioundefinedregOnlyHashtable2file, scenarioname, hasundefinedregiononlyonce, True)
                    End If

                End If


                ' Either condition blocks edits to the area parameter only; other parameters are
                ' still applied below.
                If haveundefinedreg = True Or haveMultiRegion = True Then
                    applyparams = False
                End If

                thestatsflowselement = XmlDoc.SelectSingleNode("Streamstats/STREAMFLOWS/STREAMFLOW[@name='" & scenarioname & "']")

                ' The scenario's area parameter name comes from its areaparam attribute; the
                ' scenario-level area value is read from the parsed NSSScenario copy.
                Dim areaparamName As String = thestatsflowselement.GetAttribute("areaparam")
                Dim areaValue As String = DirectCast(tmpXmlDoc.SelectSingleNode("NSSproject/NSSScenario"), XmlElement).GetAttribute("area")

                If areaparamName = "" Then
                    areaparamName = "Drainage_Area"
                End If
                ' go thru existing stats flows XML for the selected scenario name
                ' multiple regions codes should not be editable
                ' undefined regions codes should not be editable

                ' now loop  thru
                Dim NSSprojRegionXMLElem As XmlElement

                ' From here on the loop works on NSSRegion elements in the live working document,
                ' so changed attributes are what get saved.
                NSSRegionXMLNodelist = XmlDoc.SelectNodes("Streamstats/STREAMFLOWS/STREAMFLOW[@name='" & scenarioname & "']/NSSproject/NSSScenario/NSSRegion")

                For Each NSSprojRegionXMLElem In NSSRegionXMLNodelist
                    Dim regionnames As String = NSSprojRegionXMLElem.GetAttribute("name")

                    ' user may change the basin areaparamName, we need to find the correct areaparamnme and the areaValeter
                    If NSSprojRegionXMLElem.GetAttribute(areaparamName) <> areaValue Then
                        Dim aaindex As Integer = 1
                        'reset areaparamName
                        Do While aaindex <> NSSprojRegionXMLElem.Attributes.Count
                            If NSSprojRegionXMLElem.Attributes.Item(aaindex).InnerXml = areaValue Then
                                areaparamName = NSSprojRegionXMLElem.Attributes.Item(aaindex).Name
                                Exit Do
                            End If
                            aaindex = aaindex + 1
                        Loop

                    End If

                    Dim attribIndex As Integer = 1
                    ' Attribute index 0 is skipped; in the region markup shown later in this file
                    ' that position holds the region name, so only the attributes after it are
                    ' treated as parameters.
                    Do While attribIndex <> NSSprojRegionXMLElem.Attributes.Count

                        Dim paramName As String = NSSprojRegionXMLElem.Attributes.Item(attribIndex).Name

                        ' see if param name is in the listbox
                        Dim paramValue As String = ApConfigBasic.HashtableGetString(paramValuesHashtable, paramName, "")

                        Dim valueAttrib As String = NSSprojRegionXMLElem.Attributes.Item(attribIndex).InnerXml

                        ' Only numeric user values are applied; a name paired with text such as
                        ' "n/a" is ignored for this attribute.
                        If IsNumeric(paramValue) Then
                            ' now remove from ParamsNotToDisplay hashtable, so it will be displayed
                            If ApConfigBasic.HashtableGetString(ParamsNotToDisplay, paramName, "") <> "" Then
                                ParamsNotToDisplay.Remove(paramName)
                            End If
                            ' The area comparison ignores case, so DRNAREA and drnarea both match.
                            If UCase(paramName) = UCase(areaparamName) Then
                                If applyparams = True Then
                                    ' Values are compared as strings, so "12.40" against "12.4"
                                    ' still counts as a change and is written.
                                    If valueAttrib <> paramValue Then
                                        If haveMultiRegion = True Then
                                            message.AddWarning("The scenario area parameter " & areaparamName & " cannot be edited for multiple or undefined regions for region type " & regionnames & ".")

                                        Else
                                            NSSprojRegionXMLElem.Attributes.Item(attribIndex).InnerText = paramValue
                                            message?.AddMessage("Parameter " & paramName & " changed from " & valueAttrib & " to " & paramValue & " for region " & regionnames & ".")

                                            ' set NSSProject area value
                                            DirectCast(NSSprojRegionXMLElem.ParentNode, XmlElement).SetAttribute("area", paramValue)
                                            message?.AddMessage("Scenario area changed from " & valueAttrib & " to " & paramValue & " for region " & regionnames & ".")
                                        End If

                                    End If
                                Else
                                    If valueAttrib <> paramValue Then
                                        ' When area edits are blocked, a warning is raised only if
                                        ' the user actually supplied a different value; an
                                        ' unchanged value passes silently.
                                        message.AddWarning("The scenario area parameter " & areaparamName & " cannot be edited for multiple or undefined regions for region type " & scenarioname & ".")
                                    End If
                                End If
                            Else
                                If valueAttrib <> paramValue Then
                                    'update XML param value
                                    NSSprojRegionXMLElem.Attributes.Item(attribIndex).InnerText = paramValue
                                    message?.AddMessage("Parameter " & paramName & " changed from " & valueAttrib & " to " & paramValue & " for region " & regionnames & ".")

                                End If
                            End If

                        End If

                        attribIndex = attribIndex + 1

                    Loop    'loop thru attributes
                Next     ' loop thru regions

            Next


            ' Overwrites the earlier copy with the stripped and edited document.
            XmlDoc.Save(editedflowsxmlfile)

            Dim streamstatsHashTable As New Hashtable

            ' Despite the key name, this entry holds the output file path, not XML text.
            ApConfigBasic.HashtableAddValue(streamstatsHashTable, "XMLSTRING", editedflowsxmlfile, False)

            ' configfile is Nothing when no configuration file was given, and in Visual Basic
            ' Nothing compares equal to "", so the entry is then omitted.
            If configfile <> "" Then
                ApConfigBasic.HashtableAddValue(streamstatsHashTable, "XMLCONFIG", configfile, False)
            End If

            ApConfigBasic.HashtableAddValue(streamstatsHashTable, "HASUNDEFINEDREGION", scenarioundefinedregionHashtable2file, True)
            ApConfigBasic.HashtableAddValue(streamstatsHashTable, "ISUNDEFINEDREGION", scenarioundefinedregOnlyHashtable2file, True)

            ApConfigBasic.HashtableAddValue(streamstatsHashTable, "PARAMSNOTTODISPLAY", ParamsNotToDisplay, True)

            ' The recomputation reads its inputs from this hashtable and writes its results back
            ' into the same table, including RESULTXMLSTRING, RETURNMSG and RETURNCODE.
            ExtractParams.doRecomputeFlows(Nothing, streamstatsHashTable, 0, trackcancel, message, errMsg)

            If Not streamstatsHashTable Is Nothing Then
                ' The HTML report is built only when recomputation produced result XML; output
                ' paths and the EDITED flag are added to the same table first.
                If CStr(ApConfigBasic.HashtableGetValue(streamstatsHashTable, "RESULTXMLSTRING", Nothing, True)) <> "" Then
                    ApConfigBasic.HashtableAddValue(streamstatsHashTable, "OUTPUTFLOWXMLFILE", editedflowsxmlfile, True)
                    ApConfigBasic.HashtableAddValue(streamstatsHashTable, "OUTPUTFLOWHTMFILE", outhtmfile, True)
                    ApConfigBasic.HashtableAddValue(streamstatsHashTable, "EDITED", True, True)
                    ArcHydroOp.MakeHTMLResultPageForStreamstatsFlows(streamstatsHashTable)
                End If
            End If

            Dim SevereMessages As Boolean = False
            If Not streamstatsHashTable Is Nothing Then
                ' With no direct error text, the returned message is used, and any RETURNCODE
                ' other than 1 (a missing code defaults to 0) makes it an error rather than a
                ' warning. Direct error text is always treated as an error, with the returned
                ' message appended.
                If errMsg = "" Then
                    errMsg = ApConfigBasic.HashtableGetString(streamstatsHashTable, "RETURNMSG", "")

                    If ApConfigBasic.HashtableGetInteger(streamstatsHashTable, "RETURNCODE", 0) <> 1 Then
                        SevereMessages = True
                    End If
                Else
                    SevereMessages = True
                    errMsg = errMsg & ApConfigBasic.HashtableGetString(streamstatsHashTable, "RETURNMSG", "")
                End If


            End If
            ' Non-severe text is reported as a warning, so the tool can finish with notes without
            ' failing.
            If errMsg <> "" Then
                If SevereMessages = True Then
                    message.AddError(2, errMsg)
                Else
                    message.AddWarning(errMsg)
                End If
            End If

            Return


        Catch ex As Exception
            ' Unexpected failures report the full exception text, including the stack trace, as an
            ' error.
            message.AddError(2, ex.ToString)
            Return
        Finally
            If Not pSR Is Nothing Then
                Marshal.ReleaseComObject(pSR)
                pSR = Nothing
            End If
            XmlDoc = Nothing

        End Try

    End Sub

    Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub

#End Region

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            Messages.IsError()

        Catch e As Exception
            ApConfig.Write2Log(e.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

#Region "IGPFunction2 Members"

    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get
        End Get
    End Property

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

    Private ReadOnly Property HelpContext1() As Integer
        Get
        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get
        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property MetadataFile1() As String
        Get
        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get
        End Get
    End Property

    Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As System.Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

#End Region

    ''' <summary>
    ''' Returns a table mapping each region attribute name to its value across all scenarios in the
    ''' flows XML. When the same name appears in several regions or scenarios, the last one read
    ''' wins, because entries are added with overwrite set to True.
    ''' </summary>
    Public Function GetParametersfromXML(ByVal flowxmlpath As String) As System.Collections.Hashtable
        Dim areaValue As String
        Dim regionareaparametername2code As Hashtable
        Dim areaparametername As String
        Dim statsXMLHastable As New Hashtable
        ' Any exception is swallowed, and whatever entries were gathered before the failure are
        ' still returned.
        Try
            Dim sareacode As String
            Dim xmlDoc As XmlDocument
            xmlDoc = New XmlDocument()
            xmlDoc.Load(flowxmlpath)

            Dim flowXmlList As XmlNodeList
            Dim flowXmlElem As XmlElement

            Dim NSSprojectScenarioXmlElem As XmlElement
            'for the StatsflowS :

            'get the NSSproject/NSSScenario/ Project Xml per scenario - node is NSSproject
            Dim ScenarioXMLHash As New Hashtable
            flowXmlList = xmlDoc.SelectNodes("Streamstats/STREAMFLOWS") ' element
            ' Same scenario walk as in Execute: the NSSproject markup of each STREAMFLOWS child is
            ' stored under its name attribute.
            For Each flowXmlElem In flowXmlList
                Dim NSRegionNodeList As XmlNodeList = flowXmlElem.ChildNodes() ' allowMultiple="true"
                For Each NSRegionNode As XmlElement In NSRegionNodeList

                    Dim scenarionames As String = NSRegionNode.GetAttribute("name")
                    Dim ChildNodeList As XmlNodeList = NSRegionNode.ChildNodes
                    For Each ChildNode As XmlElement In ChildNodeList
                        If ChildNode.Name = "NSSproject" Then
                            Dim flowNSSprojXML As String = ChildNode.OuterXml
                            ApConfigBasic.HashtableAddValue(ScenarioXMLHash, scenarionames, flowNSSprojXML, True)
                        End If
                    Next
                Next
            Next

            ' for each scenario in the ScenarioXMLHash, find areaparam (attribute of reference point tag)
            ' and area param name for each region in the stats flows xml

            For Each scenarioname As String In ScenarioXMLHash.Keys
                ' find area param attribute value for this scenario name
                Dim StatsFlowProjectXMLstr As String = ScenarioXMLHash(scenarioname)
                Dim tmpXmlDoc As New XmlDocument
                tmpXmlDoc.LoadXml(StatsFlowProjectXMLstr)

                ' look at NSSproject/NSSScenario
                Dim NSSprojectScenarioXmlList As XmlNodeList = tmpXmlDoc.SelectNodes("NSSproject/NSSScenario")
                ' If a project has several NSSScenario elements, the area of the last one is used.
                For Each NSSprojectScenarioXmlElem In NSSprojectScenarioXmlList
                    areaValue = NSSprojectScenarioXmlElem.GetAttribute("area")
                Next
                Dim NSSregionNodeList1 As XmlNodeList = tmpXmlDoc.SelectNodes("NSSproject/NSSScenario/NSSRegion")

                ' get area param for this region
                If Not regionareaparametername2code Is Nothing Then
                    areaparametername = regionareaparametername2code(scenarioname)
                End If

                ' Without a mapped name the area parameter is taken to be DRAINAGE_AREA; the
                ' comparison below ignores case.
                If areaparametername = "" Then
                    areaparametername = "DRAINAGE_AREA"
                End If

                ' get all params for this scenario
                Dim NSSRegionNode As XmlElement
                For Each NSSRegionNode In NSSregionNodeList1
                    ' it has different names, but when the region source is USGSrasters, the west ones have drainage area
                    ' NSSRegion name="NPLNEW" WRCC_DRNAREA="12.4" magnitude="1" 

                    Dim AttributeIndex As Integer = 1
                    sareacode = NSSRegionNode.GetAttribute("name")
                    ' As in Execute, attributes are read from index 1, so the first attribute, the
                    ' region name in the sample above, is not stored as a parameter.
                    Do While AttributeIndex <> NSSRegionNode.Attributes.Count
                        Dim paramName As String = NSSRegionNode.Attributes.Item(AttributeIndex).Name
                        Dim paramValue As String
                        ' The area parameter reports the scenario-level area instead of the
                        ' region's own attribute. For example, with area="12.4" a region attribute
                        ' DRAINAGE_AREA="10" is stored as 12.4.
                        If UCase(paramName) = UCase(areaparametername) Then
                            paramValue = areaValue
                        Else
                            paramValue = NSSRegionNode.Attributes.Item(AttributeIndex).InnerXml
                        End If
                        ApConfigBasic.HashtableAddValue(statsXMLHastable, paramName, paramValue, True)
                        AttributeIndex = AttributeIndex + 1
                    Loop
                Next
            Next

        Catch ex As Exception

        End Try
        ' Also reached after a swallowed exception, so a file that cannot be read gives an empty
        ' table instead of an error.
        Return statsXMLHastable
    End Function

End Class
