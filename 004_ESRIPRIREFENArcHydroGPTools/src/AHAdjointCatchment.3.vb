' Wraps an Arc Hydro adjoint-catchment routine as a geoprocessing tool with three parameters:
' drainage lines, catchments and an output adjoint-catchment feature class. ParameterInfo reads
' the Arc Hydro document and project name from geoprocessor environments, loads the document's XML
' and builds default parameter values from its configured layers. Validate and Execute both repair
' an invalid input by substituting the value derived from the configured layer and then validating
' once more. Execute maps each GP value to an ApLayer with the fields it needs, runs the
' aggregated-watershed routine, assigns HydroIDs through a second tool, can add the result to the
' map, and saves the XML node back to the document.
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices
''' <summary>
''' ComClass registers the class, interface and event GUIDs, and the ProgId gives the name under
''' which COM creates this tool.
''' </summary>
<ComClass("66f154f2-5b95-4ff6-8fe0-c17555fedaa3", "bd9e03fe-5655-4845-a3f6-4fba1041edd0", "a36de374-03ac-468d-a2b3-9899fe482ae2"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHAdjointCatchment")> _
Public Class AHAdjointCatchment
    Implements IGPFunction

#Region "member definition"
    ''' <summary>
    ''' Created only in ParameterInfo; Execute uses it without creating it, so it relies on
    ''' ParameterInfo having run earlier on this instance, either directly or through Validate.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Created in the constructor and used both to read the ahdocument and ahprojectname
    ''' environments and to run AssignHydroID_archydro in Execute.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor
    ''' <summary>
    ''' Set from ParameterInfo on the first Validate call; Execute passes it to InternalValidate
    ''' without setting it.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Document path after CheckAndCreateAHD; Execute also uses it as the file that the config node
    ''' is saved to.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_mapThemeProgID As String
    Private m_metaDataFile As String
    ''' <summary>
    ''' Declared Long but returned through the Integer HelpContext property; 60030001 lies well
    ''' inside the Integer range, so the narrowing succeeds.
    ''' </summary>
    Private m_helpContextID As Long
    ''' <summary>
    ''' Holds the XML loaded from the document; ParameterInfo and Execute each replace it with a
    ''' fresh instance.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Node name returned by LoadXml; every GetApLayer lookup and the final SaveNode2File call are
    ''' keyed by it.
    ''' </summary>
    Private m_configNodeName As String
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Sets only fixed values; the document, project and XML state are loaded later by
    ''' ParameterInfo and loaded again by Execute.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_metaDataFile = "AdjointCatchment_archydro.xml"
        m_helpContextID = 60030001
        m_geoProcessor = New GeoProcessor()

    End Sub

#End Region

#Region "IGPFunction Members"
    ''' <summary>
    ''' Same string that FullName looks up in the function factory.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "AdjointCatchment"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Adjoint Catchment Processing"

        End Get
    End Property

    ''' <summary>
    ''' Builds the parameters in a fixed order: index 0 drainage lines, 1 catchments, 2 output.
    ''' Validate and Execute address both messages and values by these indices.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                m_gpUtilities = New GPUtilities()
                ' The project name read here, together with the config node loaded below, is what
                ' Validate's repair lookups depend on.
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")

                Dim [paramArray] As IArray = New Array
                Dim pApFramework9Layer As ApFramework9.ApLayer
                Dim pDrainageLineParameter As IGPParameterEdit
                Dim pCatchmentParameter As IGPParameterEdit
                Dim pAdjointCatchmentParameter As IGPParameterEdit
                Dim pParentName As String
                'first parameter, drainage lines

                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                'Load the XML file and add reference
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                ' LoadXml returns the node name that keys every later layer lookup in this
                ' document.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                ' The configured DrainageLine layer supplies the default value of the required
                ' input parameter.
                pApFramework9Layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", pParentName)
                pDrainageLineParameter = ApConfigGP.GetGPParameterFromApLayer("", pApFramework9Layer, "in_drainageline_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pDrainageLineParameter)

                'second parameter, Catchment
                pApFramework9Layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", pParentName)
                pCatchmentParameter = ApConfigGP.GetGPParameterFromApLayer("", pApFramework9Layer, "in_catchment_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pCatchmentParameter)


                'third parameter, out_adjoint_features, adjoint catchments
                pApFramework9Layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AdjointCatchment", pParentName)
                ' Unlike the two inputs, which pass an empty string, the output parameter is built
                ' with pParentName.
                pAdjointCatchmentParameter = ApConfigGP.GetGPParameterFromApLayer(pParentName, pApFramework9Layer, "out_adjoint_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pAdjointCatchmentParameter)

                Return [paramArray]
            Catch ex As Exception
                ' Any failure while reading the document or building parameters ends here with
                ' Nothing, so a partial array is never returned.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validates through the framework and then repairs the inputs. Messages 0 and 1 belong to
    ''' drainage lines and catchments; when either is an error, its value is replaced by one built
    ''' from the configured layer of that role, and validation runs again. Output properties are
    ''' derived from the drainage-line value only when no error remains.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                             ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            ' Lazily builds the parameter definitions; this call also creates m_gpUtilities and
            ' loads the XML state that the repair lookups below need.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            Dim pMessages As IGPMessages
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Dim bRevalidate As Boolean
            Dim pMessage As IGPMessage
            pMessage = pMessages.GetMessage(0)
            'check drainage line
            If pMessage.IsError Then
                Dim pOldValue As IGPValue
                Dim pTheParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
                pTheParameter = CType(paramvalues.Element(0), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                pOldValue = m_gpUtilities.UnpackGPValue(pTheParameter)
                Dim sname As String
                Dim pApFramework9Layer As ApFramework9.ApLayer
                pApFramework9Layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", sname)
                ' The substituted value is built from the configured DrainageLine layer as an
                ' input-direction GP value.
                Dim pNewValue As IGPValue = ApConfigGP.GPValueFromApLayer(sname, pApFramework9Layer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pNewValue, pTheParameter)
                bRevalidate = True
            End If
            'check catchment
            pMessage = pMessages.GetMessage(1)
            If pMessage.IsError Then
                Dim pOldValue As IGPValue
                Dim pTheParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
                pTheParameter = CType(paramvalues.Element(1), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                pOldValue = m_gpUtilities.UnpackGPValue(pTheParameter)
                Dim sname As String
                Dim pApFramework9Layer As ApFramework9.ApLayer
                pApFramework9Layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", sname)
                Dim pNewValue As IGPValue = ApConfigGP.GPValueFromApLayer(sname, pApFramework9Layer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pNewValue, pTheParameter)
                bRevalidate = True
            End If

            ' A single re-validation picks up the substituted values; if they are still invalid,
            ' its error messages are returned as they are.
            If bRevalidate Then pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' Severity below Error, for example warnings only, means the parameters are usable, so
            ' the output can take its properties from the drainage line.
            If pMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim pOldValue As IGPValue
                Dim pTheParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
                pTheParameter = CType(paramvalues.Element(0), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                pOldValue = m_gpUtilities.UnpackGPValue(pTheParameter)
                ' An empty drainage-line value gives nothing to copy from, so the output parameter
                ' is left unchanged.
                If Not pOldValue.IsEmpty Then
                    Dim pNewValue As IGPValue
                    Dim pTargetParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
                    pTargetParameter = CType(paramvalues.Element(2), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                    pNewValue = m_gpUtilities.UnpackGPValue(pTargetParameter)
                    ' Copies properties derived from the drainage-line value and the environment
                    ' into the output value, which is then packed back into parameter 2.
                    ApConfigGP.UpdateOutputProperties(envMgr, pOldValue, pNewValue)
                    m_gpUtilities.PackGPValue(pNewValue, pTargetParameter)
                End If
            End If

            Return pMessages

        Catch ex As Exception
            ' Any exception yields Nothing in place of a message set.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Repeats Validate's input repair and stops with one error for each input that is still bad.
    ''' Then it turns the three GP values into ApLayers, runs the adjoint-catchment routine and
    ''' HydroID assignment, and saves the config node to the document. It uses m_parameters and
    ''' m_gpUtilities as left by an earlier ParameterInfo or Validate call.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try
            Dim pMessages As IGPMessages
            Dim pTheParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter

            'Obtain the input parameters
            'Obtain the input parameters, with out update the output path parameter
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' Starts True when any message is an error, including the output's, so the
            ' re-validation below runs even when only the output failed.
            Dim bRevalidate As Boolean
            If pMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bRevalidate = True
            End If
            Dim pMessage As IGPMessage
            pMessage = pMessages.GetMessage(0)
            'check drainage line
            If pMessage.IsError Then
                Dim pOldValue As IGPValue
                pTheParameter = CType(paramvalues.Element(0), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                pOldValue = m_gpUtilities.UnpackGPValue(pTheParameter)
                Dim sname As String
                Dim pApFramework9Layer As ApFramework9.ApLayer
                pApFramework9Layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", sname)
                Dim pNewValue As IGPValue = ApConfigGP.GPValueFromApLayer(sname, pApFramework9Layer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pNewValue, pTheParameter)
                bRevalidate = True
            End If
            'check catchment
            pMessage = pMessages.GetMessage(1)
            If pMessage.IsError Then
                Dim pOldValue As IGPValue
                pTheParameter = CType(paramvalues.Element(1), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                pOldValue = m_gpUtilities.UnpackGPValue(pTheParameter)
                Dim sname As String
                Dim pApFramework9Layer As ApFramework9.ApLayer
                pApFramework9Layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", sname)
                Dim pNewValue As IGPValue = ApConfigGP.GPValueFromApLayer(sname, pApFramework9Layer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pNewValue, pTheParameter)
                bRevalidate = True
            End If


            ' After this line, bRevalidate is reused as a failure flag: it is reset, then set when
            ' either input is still an error.
            If bRevalidate Then pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            bRevalidate = False
            pMessage = pMessages.GetMessage(0)
            If pMessage.IsError Then
                ' Both checks run before the exit, so each bad input gets its own error, not just
                ' the first.
                message.AddError(2, "in_drainageline_features not defined properly.")
                bRevalidate = True
            End If

            pMessage = pMessages.GetMessage(1)
            If pMessage.IsError Then
                message.AddError(2, "in_catchment_features not defined properly.")
                bRevalidate = True
            End If

            If bRevalidate Then
                Exit Sub
            End If

            Dim pDrainageLineGPValue As IGPValue
            Dim pCatchmentGPValue As IGPValue
            Dim pTargetGPValue As IGPValue
            Dim pTargetGPParameter As IGPParameter

            'first parameter, drainage line
            pTheParameter = CType(paramvalues.Element(0), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            ' The drainage-line value from parameter 0 is held in pCatchmentGPValue, decoded into
            ' pInputDrainageLine, and later registered under the DrainageLine tag.
            pCatchmentGPValue = m_gpUtilities.UnpackGPValue(pTheParameter)
            Dim pInputDrainageLine As IFeatureClass
            m_gpUtilities.DecodeFeatureLayer(pCatchmentGPValue, pInputDrainageLine, Nothing)

            'second parameter, catchment
            pTheParameter = CType(paramvalues.Element(1), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            ' Likewise, the catchment value from parameter 1 is held in pDrainageLineGPValue and
            ' later registered under the Catchment tag.
            pDrainageLineGPValue = m_gpUtilities.UnpackGPValue(pTheParameter)
            Dim pCatchmentFC As IFeatureClass
            m_gpUtilities.DecodeFeatureLayer(pDrainageLineGPValue, pCatchmentFC, Nothing)

            'Third parameter, out_adjoint_features
            pTargetGPParameter = CType(paramvalues.Element(2), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            pTargetGPValue = m_gpUtilities.UnpackGPValue(pTargetGPParameter)

            'Obtain the input parameters
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            ' The document, project and XML are read again here, replacing the state set in
            ' ParameterInfo; the node saved at the end comes from this fresh load.
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            'Load the XML file and add reference
            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            'prepare input apFramework layer values
            Dim pInputApLayers As ApFramework9.ApLayers
            Dim pInputApLayer As ApFramework9.ApLayer
            Dim pInputGPValues As System.Collections.Hashtable
            'Define the CodeBlock Input 
            pInputGPValues = New System.Collections.Hashtable
            pInputApLayers = New ApFramework9.ApLayers
            'drainage line
            pInputApLayer = pInputApLayers.Create("DrainageLine", True)
            Dim pApFields As ApFramework9.ApFields
            Dim pApField As ApFramework9.ApField
            pApFields = pInputApLayer.Fields
            pApField = pApFields.Create("FromNode")
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ToNode")
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("GridID", 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("HydroID", 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("NextDownID", 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DrainID", 3)
            pApFields.Add(pApField, pApField.TagName)
            pInputApLayers.Add(pInputApLayer, pInputApLayer.TagName)
            ' pCatchmentGPValue here is the drainage-line value from parameter 0.
            pInputGPValues.Add(pInputApLayer.TagName, pCatchmentGPValue)
            'catchment
            pInputApLayer = pInputApLayers.Create("Catchment", True)
            pApFields = pInputApLayer.Fields
            pApField = pApFields.Create("GridID", 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("HydroID", 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("NextDownID", 3)
            pApFields.Add(pApField, pApField.TagName)
            pInputApLayers.Add(pInputApLayer, pInputApLayer.TagName)
            ' pDrainageLineGPValue here is the catchment value from parameter 1.
            pInputGPValues.Add(pInputApLayer.TagName, pDrainageLineGPValue)
            'adjoint catchment 
            pInputApLayer = pInputApLayers.Create("AdjointCatchment", False)
            pApFields = pInputApLayer.Fields
            pApField = pApFields.Create("GridID", 3)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("HydroID", 3)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DrainID", 3)
            pApFields.Add(pApField, pApField.TagName)
            pInputApLayers.Add(pInputApLayer, pInputApLayer.TagName)
            pInputGPValues.Add(pInputApLayer.TagName, pTargetGPValue)


            'Prepare the input layers for the function
            Dim pOutputApLayers As ApFramework9.ApLayers
            Dim sError As String
            ' Resolves the described layers against the configuration and GP values into the
            ' ApLayers the routine works on; failure is reported only through sError.
            pOutputApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pInputApLayers, pInputGPValues, sError)
            ' sError is not assigned before the call; in Visual Basic a Nothing string compares
            ' equal to "", so an untouched sError counts as no error.
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If



            Dim pClsWatershed As ArcHydroTools9.clsAggregatedWatershed = New ArcHydroTools9.clsAggregatedWatershedClass
            ' Runs the adjoint-catchment computation over the resolved layers, passing this tool's
            ' function name string and the cancel tracker; errors come back in sError.
            pClsWatershed.AdjointCatchmentWk(m_apProgMgr, pOutputApLayers, Me.FullName.NameString, trackcancel, False, sError)

            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If
            'process this information for HydroID
            Dim pTargetApLayer As ApFramework9.ApLayer
            pTargetApLayer = pOutputApLayers.GetApLayerByTagName("AdjointCatchment")
            'Assign HydroID for adjoint catchment
            Dim pArgArray As IVariantArray = New VarArray
            ' The feature class path is TargetLocation and Name joined by a backslash: location L
            ' and name N give "L\N".
            pArgArray.Add(pTargetApLayer.TargetLocation & "\" & pTargetApLayer.Name)
            pArgArray.Add("") 'If not use then set it to null
            ' Runs the HydroID assignment tool on that same path; Execute goes on to the map and
            ' save steps after this call whatever it returns.
            m_geoProcessor.Execute("AssignHydroID_archydro", pArgArray, trackcancel)

            ' When the result cannot be added to the map, the jump skips packing and display but
            ' still reaches the save step.
            If Not m_gpUtilities.CanAddToMap() Then
                GoTo Save
            End If
            ' The output parameter is rewritten with the final feature-layer path, so it names
            ' where the result was written.
            pTargetGPValue = m_gpUtilities.CreateParameterValue(pTargetApLayer.TargetLocation & "\" & pTargetApLayer.Name, New GPFeatureLayerType, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
            m_gpUtilities.PackGPValue(pTargetGPValue, pTargetGPParameter)
            m_gpUtilities.AddToMap(pTargetGPValue, pTargetApLayer.Name, False, Nothing)
            pTargetGPParameter.Value.SetAsText(pTargetApLayer.TargetLocation & "\" & pTargetApLayer.Name)
Save:
            ' Writes the configuration node back to the document file; it is reached whether or
            ' not the map step ran.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)


        Catch ex As System.Exception
            ' Any exception becomes one error holding the full exception text; an exception raised
            ' before the save step skips it.
            message.AddError(2, ex.ToString)
            Exit Sub
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Each call creates a new function factory and looks up "AdjointCatchment"; Execute passes
    ''' this name's NameString to the watershed routine.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim pGPFunFact As IGPFunctionFactory
            pGPFunFact = New AHGPFunctionFactory
            Return CType(pGPFunFact.GetFunctionName("AdjointCatchment"), ESRI.ArcGIS.esriSystem.IName)
        End Get

    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"

        End Get
    End Property


    ''' <summary>
    ''' Always reports licensed, so no licence check gates the tool.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            ' Set once in the constructor.
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

#End Region


End Class
