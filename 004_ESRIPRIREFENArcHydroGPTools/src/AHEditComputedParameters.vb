' Builds a geoprocessing tool that copies a flows XML file to a new path and rewrites the
' NSSRegion parameter values in the copy from a table of parameter/value pairs. ParameterInfo
' defines four parameters and records each one's position in the index fields, which Execute then
' uses to read the values. Validate caches that definition and creates the shared GP utilities on
' first use. Execute therefore relies on ParameterInfo having run already, because it uses
' m_parameters and m_gpUtilities without creating them. GetParametersfromXML reads the same XML
' layout and returns a name-to-value table of the NSSRegion parameters.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

<Guid("fe43da0f-c2c4-4976-9ab4-e24f174e2cc4")> _
Partial Public Class AHEditComputedParameters
    Implements IGPFunction2

    ''' <summary>
    ''' ClassId repeats the Guid attribute on the class, so the two strings must stay identical.
    ''' </summary>
    Public Const ClassId As String = "fe43da0f-c2c4-4976-9ab4-e24f174e2cc4"
    Public Const InterfaceId As String = "6db321c9-af49-48ef-a42c-4586377ae874"
    Public Const EventsId As String = "df8c49dc-cdbc-43e5-8e3d-cf949f3e0e62"

#Region "private members"

    ''' <summary>
    ''' MetadataFile returns this name unchanged.
    ''' </summary>
    Private m_metaDataFile As String = "EditComputedParameters_archydro.xml"
    ''' <summary>
    ''' Held as a Long, but HelpContext narrows it with CInt, so it must stay within the Integer
    ''' range.
    ''' </summary>
    Private m_helpContextID As Long = 60060503
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' The index fields are set in ParameterInfo in the same order the parameters are added, and
    ''' Execute reads paramvalues by them. Reordering the Add calls without updating these indices
    ''' would make Execute read the wrong values.
    ''' </summary>
    Private m_xmlconfigfileIndex As Integer
    Private m_flowsxmlIndex As Integer
    Private m_paramsIndex As Integer
    Private m_inputflowXML As String
    Private m_editedflowsXMLIndex As Integer

#End Region

#Region "Properties"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "EditComputedParameters"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Edit Computed Parameters"
        End Get
    End Property
    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The factory is asked for the name registered under the same string that Name
            ' returns, so the two must stay in step.
            Dim pFuncFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(pFuncFactory.GetFunctionName("EditComputedParameters"), IName)
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing makes the standard dialog show the parameters defined in ParameterInfo.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'set the dialog CLSID to NULL to use the standard GP dialog
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Define parameters
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            'call to the GPUtil helper class to create a parameter array
            Try
                ' Created once and then reused by Validate and Execute for InternalValidate and
                ' UnpackGPValue.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass()
                End If
                ' The program manager is looked up from the current map using the stored config
                ' node name. If none is found, ArcHydroTools.xml is loaded from the application
                ' path, and LoadXml sets m_configNodeName. Execute later uses that name as the
                ' fallback config node.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map-based manager, only the project element name is recorded, and
                    ' m_configNodeName keeps its earlier value.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

                End If
                Dim [paramArray] As IArray = New ArrayClass()
                Dim inFlowxml As IGPParameterEdit3 = New GPParameterClass()
                Dim editedFlowsXML As IGPParameterEdit3 = New GPParameterClass()
                Dim pFile As IGPFileDomain
                Dim paramValueTable As IGPValueTable
                Dim inparamTable As IGPValueTableType
                Dim GPString As IGPDataType

                ' A single file domain that accepts only .xml is shared by the input, output and
                ' configuration file parameters.
                pFile = New GPFileDomainClass
                pFile.AddType("xml")
                inFlowxml = ApConfigGP.GetGPParameterFile(pFile, "", "in_flowxml", "Input Flows XML File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inFlowxml)
                m_flowsxmlIndex = 0

                ' The column types are added to the table type and to the value table in the same
                ' order, so the two "Parameter" and "Value" string columns line up. Execute reads
                ' the table back as text, splitting rows on semicolons and cells on spaces.
                GPString = New GPStringType
                paramValueTable = New GPValueTable
                inparamTable = New GPValueTableType
                inparamTable.AddDataType(GPString, "Parameter", 50)
                paramValueTable.AddDataType(GPString)
                inparamTable.AddDataType(GPString, "Value", 50)
                paramValueTable.AddDataType(GPString)
                ' The inFlowxml variable is reused here for a new parameter; the input file
                ' parameter was already added to the array.
                inFlowxml = New GPParameterClass
                'in_parameters 'Input flow processing options
                inFlowxml.Name = "in_parameters"
                inFlowxml.DisplayName = "Input Parameters"
                inFlowxml.DataType = inparamTable
                inFlowxml.Value = paramValueTable
                inFlowxml.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                inFlowxml.Enabled = True
                inFlowxml.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(inFlowxml)
                m_paramsIndex = 1
                ' The output parameter uses the same .xml domain, and Execute writes the edited
                ' copy to this path.
                editedFlowsXML = ApConfigGP.GetGPParameterFile(pFile, "", "out_editedflowxml", "Output Flows XML File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(editedFlowsXML)
                m_editedflowsXMLIndex = 2

                ' This parameter is optional; when it is left empty, Execute keeps the existing
                ' config node name or falls back to the one from ArcHydroTools.xml.
                inFlowxml = ApConfigGP.GetGPParameterFile(pFile, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(inFlowxml)
                m_xmlconfigfileIndex = 3

                Return [paramArray]
            Catch ex As Exception
                ' On failure the error is logged and the property returns Nothing, so Validate
                ' would cache Nothing as m_parameters.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs after both a successful build and a failed one.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property
#End Region
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' call Validate to check for errors and propagate output schemas
            If m_parameters Is Nothing Then
                ' Built only once per instance; later validations reuse the same parameter
                ' definitions.
                m_parameters = Me.ParameterInfo
            End If
            ' UpdateParameters runs before InternalValidate, so any values it changes are
            ' validated in the same pass.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If
            ' The final True argument asks InternalValidate to also check the values against their
            ' domains, here the .xml file domain.
            Dim errorMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, errorMsgs)
            Return errorMsgs
        Catch ex As Exception
            ' Instead of throwing, Validate returns a message set with a single severity-2 error
            ' holding the exception text.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim pErrMessages As IGPMessages = New GPMessagesClass
            pErrMessages.AddError(2, ex.ToString)
            Return pErrMessages
        End Try
    End Function

    ''' <summary>
    ''' Work happens in three stages: validate and resolve configuration, parse the pairs and copy
    ''' the XML, then edit the NSSRegion attributes in the copy and save it.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim errorMessage As String
        Dim sr As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
        Dim strWshpXMLfileDirectory As String
        Dim editedflowsXMLDoc As System.Xml.XmlDocument
        Dim ValidateFlag As Boolean
        Dim outmsgs As ESRI.ArcGIS.Geodatabase.IGPMessages
        Try

            ' A non-empty errorMessage means the Spatial Analyst license check failed, and the
            ' tool stops before touching any file.
            RasterHelper.CheckSpatialAnalystLicense(errorMessage)
            If errorMessage <> "" Then
                message.AddError(2, errorMessage)
                Exit Sub
            End If

            ' Re-validates the supplied values without updating them, using the definitions cached
            ' by Validate.
            outmsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            '-----Severity Definitions
            '0 Informative Message.
            '1 Warning Message.
            '2 Error Message.
            '50 Abort Message. The tool stops at the first abort message.
            '100 Indicates a problem with the software.
            If outmsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' Severity 2 is the error level listed above; warnings (1) and informative
                ' messages (0) let execution continue.
                ValidateFlag = True
            End If
            ' Resolves the program manager again in the same way as ParameterInfo, so
            ' m_configNodeName is set for the fallback below.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

            End If
            outmsgs.GetMessage(0)

            ValidateFlag = False

            ' InternalValidate yields one message per parameter in definition order, so messages 0
            ' and 1 belong to the flows XML and the parameters table.
            If outmsgs.GetMessage(0).IsError Then
                message.AddError(2, "in_globalwatershed_features not defined properly.")
                ValidateFlag = True
            End If

            If outmsgs.GetMessage(1).IsError Then
                message.AddError(2, "in_globalwatershedpoint_features not defined properly.")
                ValidateFlag = True
            End If

            ' Execution stops when either of those two checks reported an error, before any file
            ' is read or written.
            If ValidateFlag = True Then
                Exit Sub
            End If

            'get input parameters
            Dim inParam As IGPParameter = CType(paramvalues.Element(m_flowsxmlIndex), IGPParameter)
            ' Values are read by the indices recorded in ParameterInfo.
            Dim inputflowXML As String = m_gpUtilities.UnpackGPValue(inParam).GetAsText
            Dim outParam As IGPParameter = CType(paramvalues.Element(Me.m_editedflowsXMLIndex), IGPParameter)
            strWshpXMLfileDirectory = m_gpUtilities.UnpackGPValue(outParam).GetAsText()
            Dim xmlConfigParam As IGPParameter = CType(paramvalues.Element(m_xmlconfigfileIndex), IGPParameter)
            Dim xmlConfigValue As IGPValue = m_gpUtilities.UnpackGPValue(xmlConfigParam)
            ' When a configuration file is given, the configuration is initialised from it and the
            ' config node name is taken from that file.
            If Not xmlConfigValue.IsEmpty Then
                If xmlConfigValue.GetAsText <> "" Then
                    Dim xmlFileName As String = xmlConfigValue.GetAsText
                    ESRI.PRIREFEN.ApHydro.ApConfig.initConfig(xmlFileName, False, "Ap", 0, "")
                    Dim ahConfigNodeName As String = ApConfigWork.GetConfigNodeName(xmlFileName)
                    ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName("") = ahConfigNodeName
                End If
            End If

            ' Without a node name from the optional file, the name loaded from ArcHydroTools.xml
            ' is used.
            If ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName("") = "" Then
                ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName("") = m_configNodeName
            End If

            Dim paramsParam As IGPParameter = CType(paramvalues.Element(m_paramsIndex), IGPParameter)
            Dim paramsString As String = m_gpUtilities.UnpackGPValue(paramsParam).GetAsText
            ' An empty table gives empty text here, and the tool stops with an error.
            If paramsString = "" Then
                message.AddError(2, "There is no valid parameter that can be computed.")
                Exit Sub
            End If
            Dim paramsHash As Hashtable = New Hashtable
            ' Example: "Drainage_Area 12.5;Precip 40" splits into two rows, giving
            ' Drainage_Area=12.5 and Precip=40.
            Dim paids() As String = paramsString.Split(";"c)
            For k As Integer = 0 To paids.Length - 1
                Dim paidArray() As String = paids(k).Split(" "c)
                ' A row with more or fewer than two space-separated cells, such as a value that
                ' contains a space, is skipped silently.
                If paidArray.Length = 2 Then
                    ApConfigBasic.HashtableAddValue(paramsHash, paidArray(0), paidArray(1), False)
                End If
            Next
            ' The tool stops only when no row produced a valid pair.
            If paramsHash.Count = 0 Then
                message.AddError(2, "There is no valid parameter/value pair passed as input parameters string.")
                Exit Sub
            End If

            Dim inflowsXMLdoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
            ' Setting XmlResolver to Nothing stops the loader from fetching external DTDs or
            ' entities referenced by the file.
            inflowsXMLdoc.XmlResolver = Nothing
            inflowsXMLdoc.Load(inputflowXML)
            ' The input file is saved unchanged to the output path and reloaded, so all edits
            ' apply to the copy. If a later step throws, the output file holds the unedited copy.
            inflowsXMLdoc.Save(strWshpXMLfileDirectory)
            editedflowsXMLDoc = New System.Xml.XmlDocument
            editedflowsXMLDoc.XmlResolver = Nothing
            ' inflowsXMLdoc stays unmodified in memory, because the undefined-region checks below
            ' need the REGIONS elements that are removed from the edited copy.
            editedflowsXMLDoc.Load(strWshpXMLfileDirectory)

            Dim hashtable_regnssproject As Hashtable = New Hashtable
            Dim xmlnodelist As System.Xml.XmlNodeList
            ' The outer loop goes over each STREAMFLOWS element and the middle loop over its
            ' STREAMFLOW children, keyed by their name attribute, which is the region type.
            xmlnodelist = editedflowsXMLDoc.SelectNodes("Streamstats/STREAMFLOWS")
            Dim xmlele As System.Xml.XmlElement
            For Each xmlele In xmlnodelist
                Dim xmlnodelist1 As System.Xml.XmlNodeList = xmlele.ChildNodes
                Dim xmlele1 As System.Xml.XmlElement
                ' Every child here must be an element; any other node type fails the XmlElement
                ' cast and ends in the catch block.
                For Each xmlele1 In xmlnodelist1
                    Dim strRegType As String = xmlele1.GetAttribute("name")
                    Dim hashtable_reg As Hashtable = New Hashtable
                    Dim xmlnodelist2 As System.Xml.XmlNodeList = xmlele1.ChildNodes
                    Dim xmlele2 As System.Xml.XmlElement
                    For Each xmlele2 In xmlnodelist2
                        ' Each region type's NSSproject is stored as XML text, and every other
                        ' child is collected for removal.
                        If xmlele2.Name = "NSSproject" Then
                            Dim nssscenarioXML As String = xmlele2.OuterXml
                            ApConfigBasic.HashtableAddValue(hashtable_regnssproject, strRegType, nssscenarioXML, True)
                            Continue For
                        End If
                        ' Keys combine the region type and the child name, for example
                        ' "Peak-REGIONS".
                        ApConfigBasic.HashtableAddValue(hashtable_reg, strRegType + "-" + xmlele2.Name, xmlele2, False)

                    Next
                    ' Removal happens after the enumeration has finished, because removing nodes
                    ' from the live ChildNodes list while iterating it would disturb the loop.
                    ' Afterwards each STREAMFLOW in the copy keeps only its NSSproject.
                    If hashtable_reg.Count > 0 Then
                        For Each xmlele2 In hashtable_reg.Values
                            xmlele1.RemoveChild(xmlele2)
                        Next
                        hashtable_reg.Clear()
                    End If

                Next


            Next

            'for every region type see whether the area parameter changed, if yes update it for every region
            Dim hashtable_undefinedregiontypes As Hashtable = New Hashtable 'undefined region types hashtable
            Dim hashtable_warning As Hashtable = New Hashtable 'if there is one warning message for the region type
            ' Each region type is checked for multiple regions or an undefined region, because
            ' these conditions block edits to the scenario area parameter.
            For Each regionType As String In hashtable_regnssproject.Keys
                Dim nssscenarioXML As String = hashtable_regnssproject(regionType)
                Dim hasUndefinedRegion As String = False
                Dim isUndefinedRegionOnly As Boolean = False
                Dim multipleRegions As Boolean = False
                Dim boolNoWarning As Boolean = True
                Dim nssscenario_xmldoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
                nssscenario_xmldoc.LoadXml(nssscenarioXML)

                ' The region count comes from the stored NSSproject text; more than one NSSRegion
                ' sets multipleRegions.
                xmlnodelist = nssscenario_xmldoc.SelectNodes("NSSproject/NSSScenario/NSSRegion")
                If Not xmlnodelist Is Nothing Then
                    If xmlnodelist.Count > 1 Then
                        multipleRegions = True
                    End If

                End If
                ' The original document is searched here, because the REGIONS elements no longer
                ' exist in the edited copy. The region type is inserted directly into the XPath
                ' string.
                Dim xmlele_undefregion As System.Xml.XmlNode = inflowsXMLdoc.SelectSingleNode("Streamstats/STREAMFLOWS/STREAMFLOW[@name='" + regionType + "']" + "/REGIONS/REGION[@name='Undefined Region']")
                If Not xmlele_undefregion Is Nothing Then
                    hasUndefinedRegion = True
                    ApConfigBasic.HashtableGetValue(hashtable_undefinedregiontypes, regionType, hasUndefinedRegion, True)
                    ' The undefined-only case is when "Undefined Region" is the sole REGION of the
                    ' type.
                    If inflowsXMLdoc.SelectNodes("Streamstats/STREAMFLOWS/STREAMFLOW[@name='" + regionType + "']" + "/REGIONS/REGION").Count = 1 Then
                        isUndefinedRegionOnly = True
                        ApConfigBasic.HashtableGetValue(hashtable_warning, regionType, isUndefinedRegionOnly, True)
                    End If
                End If
                ' Either condition turns off area edits for every region of this type.
                If hasUndefinedRegion Or multipleRegions Then
                    boolNoWarning = False
                End If
                ' The area parameter name comes from the STREAMFLOW areaparam attribute, and the
                ' scenario area comes from the NSSScenario area attribute.
                xmlele = editedflowsXMLDoc.SelectSingleNode("Streamstats/STREAMFLOWS/STREAMFLOW[@name='" + regionType + "']")
                Dim strAreaParam As String = xmlele.GetAttribute("areaparam")
                xmlele = nssscenario_xmldoc.SelectSingleNode("NSSproject/NSSScenario")
                Dim scenarioarea As String = xmlele.GetAttribute("area")
                If strAreaParam = "" Then
                    strAreaParam = "Drainage_Area"
                End If

                ' These NSSRegion elements are in the edited document, so any change to them is
                ' written to the output file.
                xmlnodelist = editedflowsXMLDoc.SelectNodes("Streamstats/STREAMFLOWS/STREAMFLOW[@name='" + regionType + "']/NSSproject/NSSScenario/NSSRegion")
                For Each xmlele In xmlnodelist
                    Dim regionname As String = xmlele.GetAttribute("name")
                    ' GetAttribute returns an empty string for a missing attribute, so a missing
                    ' area attribute also triggers the search. Example: if Drainage_Area is absent
                    ' and DRNAREA="12.5" equals the scenario area "12.5", strAreaParam becomes
                    ' DRNAREA and stays that for the later regions of this type.
                    If xmlele.GetAttribute(strAreaParam) <> scenarioarea Then
                        ' Both attribute loops start at index 1, so the first attribute of an
                        ' NSSRegion is never matched or edited.
                        For k As Integer = 1 To xmlele.Attributes.Count - 1
                            If xmlele.Attributes.Item(k).InnerXml = scenarioarea Then
                                strAreaParam = xmlele.Attributes.Item(k).Name
                                Exit For
                            End If
                        Next
                    End If
                    For k As Integer = 1 To xmlele.Attributes.Count - 1
                        Dim areaparamname As String = xmlele.Attributes.Item(k).Name
                        ' An attribute is edited only when its name appears in the input pairs and
                        ' the supplied value is not empty.
                        Dim changeValue As String = ApConfigBasic.HashtableGetString(paramsHash, areaparamname, "")
                        If changeValue <> "" Then
                            Dim oldValue As String
                            ' Matching against the area parameter name ignores case; matching
                            ' against the input pairs uses the attribute name as given.
                            If UCase(areaparamname) = UCase(strAreaParam) Then
                                If boolNoWarning Then 'there are not multiple or undefined regions for the region type
                                    oldValue = xmlele.Attributes.Item(k).InnerXml
                                    If oldValue <> changeValue Then
                                        If multipleRegions Then
                                            message.AddWarning("The scenario area parameter " + strAreaParam + " cannot be edited for multiple or undefined regions for region type " + regionname + ".") 'give a warning that for undefined region the scenario area parameter cannot be changed.
                                        Else
                                            ' The region attribute and the parent NSSScenario area
                                            ' are both set to the new value. Example: changing
                                            ' 12.5 to 15 sets DRNAREA="15" and area="15", so the
                                            ' next region of this type compares against the same
                                            ' area.
                                            xmlele.Attributes.Item(k).InnerText = changeValue
                                            If Not message Is Nothing Then
                                                message.AddMessage("Parameter " + areaparamname + " changed from " + oldValue + " to " + changeValue + " for region " + regionname + ".")
                                            End If
                                            Dim parentele As System.Xml.XmlElement = xmlele.ParentNode
                                            parentele.SetAttribute("area", changeValue)
                                            If Not message Is Nothing Then
                                                message.AddMessage("Scenario area changed from " + oldValue + " to " + changeValue + " for region " + regionname + ".")
                                            End If

                                        End If

                                    End If
                                Else
                                    ' With multiple or undefined regions, a differing area value
                                    ' only produces a warning and the attribute is left as it was.
                                    oldValue = xmlele.Attributes.Item(k).InnerXml
                                    If oldValue <> changeValue Then
                                        message.AddWarning("The scenario area parameter " + strAreaParam + " cannot be edited for multiple or undefined regions for region type " + regionType + ".")
                                    End If
                                End If
                            Else
                                ' For parameters other than the area parameter, the value is
                                ' overwritten whenever it differs, whatever the region count.
                                oldValue = xmlele.Attributes.Item(k).InnerXml
                                If oldValue <> changeValue Then
                                    xmlele.Attributes.Item(k).InnerText = changeValue
                                    If Not message Is Nothing Then
                                        message.AddMessage("Parameter " + areaparamname + " changed from " + oldValue + " to " + changeValue + " for region " + regionname + ".")
                                    End If
                                End If
                            End If

                        End If

                    Next
                Next

            Next
            ' The edited copy is saved only when every step above completed; an empty edit set
            ' still rewrites the file without the non-NSSproject children.
            editedflowsXMLDoc.Save(strWshpXMLfileDirectory)

        Catch ex As Exception
            ' Any exception is reported as a severity-2 error instead of being thrown to the
            ' caller.
            message.AddError(2, ex.ToString)
        Finally
            ' sr is released only when it was set.
            If Not sr Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sr)
                sr = Nothing
            End If
            editedflowsXMLDoc = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Only reads IsError, so the messages that Validate returns stay exactly as InternalValidate
    ''' produced them; any exception is logged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Messages.IsError()

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a table from NSSRegion attribute names to display values; on any exception it
    ''' returns what it has collected so far, possibly an empty table.
    ''' </summary>
    Public Function GetParametersfromXML(ByVal flowxmlpath As String) As Hashtable
        Dim strAreaParam As String
        Dim scenarioarea As String
        Dim paramarealtUndefHash As Hashtable
        Dim areaparamname, paramValue As String
        Dim paramHash As Hashtable = New Hashtable
        Dim xmlnodelist As System.Xml.XmlNodeList
        Dim xmlele As System.Xml.XmlElement
        Try
            Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
            ' External DTDs and entities are not resolved, as in Execute.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(flowxmlpath)
            'first get the parameters and their default value that will be queried to fill the table
            'the insearial parameters is "name"
            Dim hashparamterstosearch As Hashtable = New Hashtable
            ' Parameters flagged with displayparam='0' in any region are collected by name; their
            ' values are later shown as "PRISM based value" instead of the stored number.
            xmlnodelist = xmlDoc.SelectNodes("Streamstats/STREAMFLOWS/STREAMFLOW/REGIONS/REGION/PARAMETERS/PARAMETER[@displayparam='0']")
            If Not xmlnodelist Is Nothing Then
                For Each xmlele In xmlnodelist
                    ApConfigBasic.HashtableAddValue2(hashparamterstosearch, xmlele.GetAttribute("name"), xmlele.GetAttribute("name"), 0)
                Next
            End If

            'read NSSproject element and count NSSRegion, how many different parameters
            'for each region type we have multiple records for the parameters
            Dim hashtable_regnssproject As Hashtable = New Hashtable
            ' Only the NSSproject text of each STREAMFLOW is kept per region type; REGIONS and
            ' other children are skipped.
            xmlnodelist = xmlDoc.SelectNodes("Streamstats/STREAMFLOWS")
            Dim xmlele1 As System.Xml.XmlElement
            For Each xmlele1 In xmlnodelist
                Dim xmlnodelist1 As System.Xml.XmlNodeList = xmlele1.ChildNodes
                Dim xmlele2 As System.Xml.XmlElement
                For Each xmlele2 In xmlnodelist1
                    Dim strRegType As String = xmlele2.GetAttribute("name")
                    Dim xmlnodelist2 As System.Xml.XmlNodeList = xmlele2.ChildNodes
                    Dim xmlele3 As System.Xml.XmlElement
                    For Each xmlele3 In xmlnodelist2
                        If xmlele3.Name = "NSSproject" Then
                            Dim sAssocScenarioXML As String = xmlele3.OuterXml
                            ApConfigBasic.HashtableAddValue(hashtable_regnssproject, strRegType, sAssocScenarioXML, True)
                            Continue For
                        ElseIf xmlele3.Name = "REGIONS" Then
                            Continue For
                        End If
                    Next
                Next
            Next

            ' xmlDoc is replaced here by each region type's NSSproject fragment, so the full file
            ' is no longer held.
            For Each regionType As String In hashtable_regnssproject.Keys
                Dim nssscenarioXML As String = hashtable_regnssproject(regionType)
                xmlDoc = New System.Xml.XmlDocument
                xmlDoc.LoadXml(nssscenarioXML)

                ' When there are several NSSScenario elements, the area of the last one is used.
                xmlnodelist = xmlDoc.SelectNodes("NSSproject/NSSScenario")
                For Each xmlele1 In xmlnodelist
                    scenarioarea = xmlele1.GetAttribute("area")
                Next
                xmlnodelist = xmlDoc.SelectNodes("NSSproject/NSSScenario/NSSRegion")

                If Not paramarealtUndefHash Is Nothing Then
                    strAreaParam = paramarealtUndefHash(regionType)
                End If
                ' Unlike Execute, the area parameter is matched by the name Drainage_Area rather
                ' than by the STREAMFLOW areaparam attribute.
                If strAreaParam = "" Then
                    strAreaParam = "Drainage_Area"
                End If
                Dim i As Integer
                For Each xmlele1 In xmlnodelist

                    ' Index 0 is skipped here, just as in Execute.
                    For i = 1 To xmlele1.Attributes.Count - 1
                        areaparamname = xmlele1.Attributes.Item(i).Name
                        ' A name found in the displayparam set takes precedence over both the area
                        ' match and the stored value.
                        If ApConfigBasic.HashtableGetValue(hashparamterstosearch, areaparamname, Nothing, True) <> "" Then
                            paramValue = "PRISM based value"

                        Else
                            ' Example: with scenario area "12.5", a DRAINAGE_AREA attribute is
                            ' reported as 12.5 whatever value it stores on the region.
                            If UCase(areaparamname) = UCase(strAreaParam) Then
                                paramValue = scenarioarea
                            Else
                                paramValue = xmlele1.Attributes.Item(i).InnerXml
                            End If
                        End If
                        ' Entries are keyed by attribute name across all region types and regions,
                        ' so a name that repeats maps to a single entry.
                        ApConfigBasic.HashtableAddValue(paramHash, areaparamname, paramValue, True)
                    Next


                Next
            Next


        Catch ex As Exception

        End Try
        ' Exceptions are swallowed by the empty catch block, so a file that is missing or
        ' malformed yields an empty or partial table without any error.
        Return paramHash
    End Function
End Class
