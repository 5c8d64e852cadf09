' Defines a geoprocessing tool that adds from-node and to-node values to a line feature class,
' driven by an XML configuration document named in the geoprocessing environment. ParameterInfo
' reads the environment, loads the configuration and builds two parameters: the input lines,
' defaulted from the configured "Line" layer, and a derived output. Validate and Execute first
' fill in that default when the input is invalid. Both then describe a "Line" layer with FromNode
' and ToNode fields. Execute matches that layer to the user's input, reads a snap tolerance and
' calls ArcHydroOp.GenerateFromNodeToNode. Validate and Execute use m_gpUtilities, which only
' ParameterInfo creates, so ParameterInfo must be read before either runs.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ApFramework9

<ClassInterface(ClassInterfaceType.None)> _
<ComClass(AHGenerateFNodeTNode.ClassId, AHGenerateFNodeTNode.InterfaceId, AHGenerateFNodeTNode.EventsId)> _
Public Class AHGenerateFNodeTNode
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    ''' <summary>
    ''' These three GUIDs are the COM identities passed to ComClass above; changing any of them
    ''' gives the class a new COM identity, so existing registrations no longer match it.
    ''' </summary>
    Public Const ClassId As String = "dc9226fe-85a3-45d8-8c43-67c4e1d03723"
    Public Const InterfaceId As String = "e3ce1839-32cc-46e6-9de9-9778b9ee29a8"
    Public Const EventsId As String = "45cac1e8-e2ad-4e13-b23f-883cd383c125"
    ''' <summary>
    ''' Cached copy of the parameter definitions that InternalValidate checks user values against;
    ''' Validate fills it from ParameterInfo the first time it finds it empty.
    ''' </summary>
    Private m_Parameters As IArray
    ''' <summary>
    ''' Assigned only inside ParameterInfo; Validate and Execute call through it without creating
    ''' it.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities
    Private m_metaDataFile As String = "GenerateFNodeTNode_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, which is typed Integer; this value lies within Integer range, so
    ''' the narrowing conversion succeeds.
    ''' </summary>
    Private m_helpContextID As Long = 60020003
    ''' <summary>
    ''' Used to read the "ahdocument" and "ahprojectname" environment values and to switch
    ''' AddOutputsToMap off around the main operation.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor

    'ap gp tools
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Holds the loaded configuration; GetApLayer, GetFunctionParam and the final save all go
    ''' through it.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr
    'this is xml node name
    Private m_configNodeName As String


    Public Sub New()

    End Sub

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "GenerateFNodeTNode"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Generate From/To Node for Lines"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim parameters As IArray
                Dim parameterInLine As IGPParameterEdit
                Dim parameterOutLine As IGPParameterEdit
                Dim strLyrName As String
                Dim ApLyr As ApLayer

                m_gpUtilities = New GPUtilitiesClass

                ' Both names come from geoprocessing environment settings; the document name is
                ' then replaced by whatever CheckAndCreateAHD returns before the configuration is
                ' loaded from it.
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                m_ahdName = CheckAndCreateAHD(m_ahdName)

                m_apProgMgr = New ApProgWorkMgr
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                ' Create the array to hold the parameters
                parameters = New ESRI.ArcGIS.esriSystem.Array

                ' Now we have to build each of the parameters - remember the
                ' order you add them to the array is the order they should be 
                ' supplied (left to right).

                ApLyr = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", strLyrName)
                ' FEATURECLASS INPUT
                ' 1st parameter - Input Line
                parameterInLine = GetGPParameterFromApLayer("", ApLyr, "in_line_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

                ' Finally add in the parameter to the IArray
                parameters.Add(parameterInLine)

                ' FEATURECLASS OUTPUT
                ' 2nd parameter - derived output feature class
                parameterOutLine = GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")

                parameters.Add(parameterOutLine)

                ' Any exception while building the parameters makes the property return Nothing,
                ' so Validate's cached m_Parameters stays empty and is requested again on its next
                ' call.
                ParameterInfo = parameters
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Dim boolReturnDefault As Boolean
        Dim gpMessages As IGPMessages
        Dim gpMessage As IGPMessage
        Dim g_ValueReturn As IGPValue
        Dim gpParam As IGPParameter
        Dim gpvalue As IGPValue
        Dim gpFields As ApFields
        Dim AppXmlLayers As ApLayers
        Dim pApLayer As ApLayer
        Dim resultApLayer As ApLayer
        Dim strLyrName As String

        Try
            '-----------------------------------------
            ' Initialize the default value to true and
            ' add this constant value to the gp
            '-----------------------------------------
            If m_Parameters Is Nothing Then
                m_Parameters = Me.ParameterInfo
            End If

            ' Message index 0 corresponds to the first parameter, the input lines, which is why
            ' only GetMessage(0) is examined below.
            gpMessages = m_gpUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, True, envMgr)

            ' FEATURECLASS? 
            ' check the 1st parameter - Input Line
            gpMessage = gpMessages.GetMessage(0)
            ' An invalid input is replaced by the layer configured under the "Line" tag, packed
            ' back into the first parameter as the default value.
            If gpMessage.IsError Then
                ' The input dataset is not defined properly
                ' set the defaults
                gpParam = paramvalues.Element(0)
                gpvalue = m_gpUtilities.UnpackGPValue(gpParam)

                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", strLyrName)
                ' output fields to the input lines
                g_ValueReturn = GPValueFromApLayer(strLyrName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(g_ValueReturn, gpParam)
                boolReturnDefault = True
            End If

            If boolReturnDefault Then
                ' Validation is repeated so the returned messages describe the packed default
                ' rather than the rejected value.
                gpMessages = m_gpUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, True, envMgr)

            End If

            Dim flowIDresultLyr As ApLayer
            Dim fromNodefield As ApField
            Dim toNodefield As ApField
            Dim gpLayer As ApLayer

            'check the first input fc
            If (gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError) Then
                '1. define outputField
                AppXmlLayers = New ApLayers
                With AppXmlLayers
                    ' Builds an in-memory description of the result: a layer tagged "Line"
                    ' carrying a FromNode and a ToNode field, the two fields the tool adds.
                    resultApLayer = .Create("Line")
                End With

                gpFields = resultApLayer.Fields

                With gpFields

                    fromNodefield = gpFields.Create("FromNode")
                    gpFields.Add(fromNodefield, fromNodefield.TagName)

                    toNodefield = gpFields.Create("ToNode")
                    gpFields.Add(toNodefield, toNodefield.TagName)
                End With

                AppXmlLayers.Add(resultApLayer, resultApLayer.TagName)

                ' 2. associate user input to Gp layers

                gpParam = paramvalues.Element(0)
                gpvalue = m_gpUtilities.UnpackGPValue(gpParam)
                ' With no input value there is nothing to match fields against, so the field and
                ' output updates are skipped.
                If gpvalue.IsEmpty = False Then

                    flowIDresultLyr = AppXmlLayers.GetApLayerByTagName("Line")

                    ' Looks up the configured layer under the same tag as the description, so the
                    ' parameter's field list matches the configuration.
                    gpLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, flowIDresultLyr.TagName, "")

                    UpdateGPParameterWithFields(gpParam, gpLayer)

                    '3. update defaultoutput
                    gpParam = paramvalues.Element(0)
                    Dim outputParam As IGPParameter
                    outputParam = paramvalues.Element(1)
                    ' The derived output parameter is set from the input parameter.
                    UpdateOutputDETableWithInput(gpParam, outputParam)
                End If

            End If

            ' return the messages in case other tools want to use them in concatenation for other tools
            Validate = gpMessages

        Catch ex As Exception
            ' On any exception the method returns Nothing instead of a message list.
            Return Nothing
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim gpMessages As IGPMessages
        Dim gpMessage As IGPMessage
        Dim strParameter As String
        Dim errMessage As String

        Dim boolReturnDefault As Boolean

        Dim resultApLayer As ApLayer
        Dim AppXmlLayers As ApLayers
        Dim ResultAppLayersToBeUpdated As ApLayers
        Dim gpvalue As IGPValue
        Dim gpParam As IGPParameter
        Dim gpFields As ApFields
        Dim AppHashResultLayerGPValue As Hashtable

        Dim tolerance As String

        Dim r_AddOutPutsToMap As Boolean


        Try
            ' Unlike Validate, this passes False for updating values, so the run checks the values
            ' as supplied.
            gpMessages = m_gpUtilities.InternalValidate(m_Parameters, paramvalues, False, False, envMgr)

            ' An error of any severity anywhere forces a second validation below, even if the
            ' input message itself is not an error.
            If (gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                boolReturnDefault = True
            End If

            ' FEATURECLASS? 
            ' check the 1st parameter - Input Line
            gpMessage = gpMessages.GetMessage(0)
            If gpMessage.IsError Then
                ' The input dataset is not defined properly
                ' set the defaults
                gpParam = paramvalues.Element(0)
                gpvalue = m_gpUtilities.UnpackGPValue(gpParam)
                resultApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", strParameter)
                ' output fields to the input lines
                gpvalue = GPValueFromApLayer(strParameter, resultApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpvalue, gpParam)
                boolReturnDefault = True
            End If
            ' if the input is not defined properly, set the defaults and return

            If boolReturnDefault Then
                gpMessages = m_gpUtilities.InternalValidate(m_Parameters, paramvalues, False, False, envMgr)
            End If

            ' Reset so that only the input's message after the second validation decides whether
            ' the run stops.
            boolReturnDefault = False

            gpMessage = gpMessages.GetMessage(0)
            If gpMessage.IsError Then
                ' Adds an error with code 2 and ends the run when the input is still invalid after
                ' the default was applied.
                message.AddError(2, "in_drainagearea_features not defined properly.")
                boolReturnDefault = True
            End If

            ' if the input is not defined properly, set the defaults and return
            If boolReturnDefault Then
                Exit Sub
            End If
            gpParam = paramvalues.Element(0)
            gpvalue = m_gpUtilities.UnpackGPValue(gpParam)
            ' The environment and configuration are read again here, so the run uses the current
            ' document and project rather than those seen when ParameterInfo was read.
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_apProgMgr = New ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            ' Maps each layer tag in the description to the user's value; here it holds the single
            ' entry "Line" mapped to the input.
            AppHashResultLayerGPValue = New Hashtable

            ' 1. define outputField
            AppXmlLayers = New ApLayers

            With AppXmlLayers
                resultApLayer = .Create("Line")
            End With

            gpFields = resultApLayer.Fields
            Dim fromNodeField As ApField
            Dim toNodeField As ApField

            With gpFields
                fromNodeField = gpFields.Create("FromNode")
                gpFields.Add(fromNodeField, fromNodeField.TagName)
                toNodeField = gpFields.Create("ToNode")
                gpFields.Add(toNodeField, toNodeField.TagName)
            End With

            AppXmlLayers.Add(resultApLayer, resultApLayer.TagName)

            ' 2. associate user input to Gp layers
            AppHashResultLayerGPValue.Add(resultApLayer.TagName, gpvalue)

            ' Resolves the described layers against the configuration and the user's values;
            ' failures come back through errMessage, which is checked before the result is used.
            ResultAppLayersToBeUpdated = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, AppXmlLayers, AppHashResultLayerGPValue, errMessage)
            '2. output
            resultApLayer = ResultAppLayersToBeUpdated.GetApLayerByTagName("Line")

            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Sub
            End If

            ' The snap tolerance is shared with the function entry "FindNextDownstreamIDSameFC" in
            ' the configuration; an absent value comes back as an empty string.
            tolerance = m_apProgMgr.GetFunctionParam(m_configNodeName, "FindNextDownstreamIDSameFC", "SnapToleranceFactor", "")

            'back to default if nothing was in the config file.
            tolerance = IIf(tolerance = "", 0.1, tolerance)
            ' IIf evaluates both branches and tolerance is a String, so 0.1 is stored as text: ""
            ' becomes "0.1", "abc" becomes "0.1", and "0.5" stays "0.5".
            tolerance = IIf(IsNumeric(tolerance), tolerance, 0.1)

            'outputlayer map document may have officially ended up in a wrong state sometimes because tools added layers into it. weired. so, temperally output to memory
            r_AddOutPutsToMap = m_geoProcessor.AddOutputsToMap
            ' Outputs are kept off the map during the operation; the saved setting is restored in
            ' Finally, so it returns to its old value even when the operation throws.
            m_geoProcessor.AddOutputsToMap = False
            Try
                Call ArcHydroOp.GenerateFromNodeToNode(resultApLayer, tolerance, _
                                    m_apProgMgr.iProgDebug, trackcancel, message, errMessage)
            Finally
                m_geoProcessor.AddOutputsToMap = r_AddOutPutsToMap
            End Try

            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Sub
            End If
            ' The configuration node is written back to the document only after the operation
            ' reports no error.
            Call m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

        Catch ex As Exception
            ' Any exception is reported as an error with code 2 carrying the full exception text,
            ' rather than propagating to the caller.
            message.AddError(2, ex.ToString)
        Finally

        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pGpFact As IGPFunctionFactory = New AHGPFunctionFactory()
            ' The factory is asked for the same name that Name returns; the two strings must stay
            ' identical for the lookup to find this tool.
            Dim pName As IName = pGpFact.GetFunctionName("GenerateFNodeTNode")
            Return pName
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID

        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed in every case.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the tool with the standard geoprocessing dialog.
            Return Nothing
        End Get
    End Property

End Class
