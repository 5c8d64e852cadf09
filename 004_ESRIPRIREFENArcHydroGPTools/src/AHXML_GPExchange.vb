' Two geoprocessing tools hand XML work to the GISXDE library: one imports a schema definition
' from an XML file into a file geodatabase, and the other applies an XSL stylesheet to an XML file
' and writes the result to a new file. Each class builds its parameter list in ParameterInfo, and
' that getter also creates the GPUtilities instance that Validate and Execute call into, so
' ParameterInfo has to be read, directly or through the first Validate call, before Execute runs.
' Validate caches the parameter definitions in m_parameters, and UpdateParameters replaces them
' with the current values whenever updateValues is True. Execute reads its parameters by position,
' checks the inputs, calls the library, and sets the derived out_complete parameter to True only
' when it reaches the end without error. All failures are reported through the IGPMessages object
' passed in.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Xml

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Config
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces

Imports ESRI.PRIREFEN.GISXDE.Message


''' <summary>
''' GP tool help the user import spatial database definition to a current geodatabase
''' </summary>
''' <remarks></remarks>
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHXMLExchangeImport")> _
<Guid("a0fdc996-ca0d-4751-8979-6ecb67ffa1dc")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class AHXMLExchangeImport
    Implements IGPFunction2
    'Tool should provide These Values
    Private m_metaDataFile As String = "ImportfromXML_archydro.xml"
    ''' <summary>
    ''' HelpContext returns this value as an Integer; 60070002 is within Integer range, so the
    ''' narrowing conversion succeeds.
    ''' </summary>
    Private m_helpContextID As Long = 60070002
    Private m_geoProcessor As IGeoProcessor
    ''' <summary>
    ''' Assigned only inside ParameterInfo, so it stays Nothing until that getter has run. Validate
    ''' and Execute both call InternalValidate or UnpackGPValue on it.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Holds the definitions from ParameterInfo after the first Validate call, and afterwards
    ''' whatever value array UpdateParameters last stored. Execute passes it to InternalValidate.
    ''' </summary>
    Private m_parameters As IArray

    Public Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub

    ''' <summary>
    ''' FullName looks the tool up in AHGPFunctionFactory using this same string, so the two
    ''' literals must stay identical.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "ImportFromXML"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Import from XML"
        End Get
    End Property

    ''' <summary>
    ''' Builds three parameters in a fixed order: index 0 is the input XML file, 1 is the output
    ''' workspace, and 2 is the derived completion flag. Execute reads them by these indices, so any
    ''' reordering must be matched there. If an exception is thrown, it is logged and the getter
    ''' falls through, returning Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                Dim paramArr As IArray = New ESRI.ArcGIS.esriSystem.Array
                ' A new GPUtilities is created on every read, replacing the instance that Validate
                ' and Execute use.
                m_gpUtilities = New GPUtilities
                Dim inputFileParameter As IGPParameterEdit3 = Nothing
                Dim outputParameter As IGPParameterEdit3 = Nothing

                Dim pDomain As IGPFileDomain = Nothing

                'input xml file
                pDomain = New GPFileDomain
                ' Restricts the file picker and validation to the .xml extension.
                pDomain.AddType("xml")
                inputFileParameter = ApConfigGP.GetGPParameterFile(pDomain, "", "input_xmlfile", "Input XML File for Import", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(inputFileParameter)

                Dim pDomain_wk As IGPWorkspaceDomain = Nothing
                pDomain_wk = New GPWorkspaceDomain
                ' Local database workspaces cover both file and personal geodatabases. Execute
                ' narrows this further by rejecting any path that does not end in .gdb.
                pDomain_wk.AddType(esriWorkspaceType.esriLocalDatabaseWorkspace)
                'Output
                outputParameter = New GPParameter
                With outputParameter
                    .Name = "output_filegeodatabase"
                    .DisplayName = "Output File Geodatabase (.gdb)"
                    .DataType = New DEWorkspaceType
                    ' The value is created with the same DEWorkspaceType as DataType, so the empty
                    ' default path carries the type that validation expects.
                    .Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pDomain_wk
                End With

                paramArr.Add(outputParameter)

                ' This derived output is not entered by the user. Execute sets it to True as its
                ' final step, so it reads True only after an import that fully succeeded.
                outputParameter = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                paramArr.Add(outputParameter)

                Return paramArr

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally
                ' Forcing a collection and waiting for finalizers lets COM objects whose runtime
                ' wrappers are pending finalization be released. This runs every time the getter
                ' is read, including the first Validate call.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The framework calls this while the dialog is being edited. It returns the messages from
    ''' InternalValidate, or, if anything throws, a new message set that holds only the exception
    ''' text.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                             ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' On the first call the cache is filled with the definitions from ParameterInfo. This
            ' also creates m_gpUtilities, which the next lines need.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            ' When updateValues is True, UpdateParameters replaces m_parameters with the incoming
            ' value array before InternalValidate runs, so the first argument is then that array
            ' rather than the definitions built by ParameterInfo.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pMessages)
            Return pMessages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Error code 2 is the same code Execute uses for all of its own errors.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Runs the import: unpack the two paths, reject a non-.gdb output, reject a missing input
    ''' file, call the GISXDE importer, then either copy the importer's messages out on failure or
    ''' set out_complete on success.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                       ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim m_gpMessages As IGPMessages

        Try
            m_gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim pParameter As IGPParameter
            ' Get input XML file parameter
            pParameter = paramvalues.Element(0)
            ' UnpackGPValue yields the value held behind the parameter, and GetAsText below turns
            ' it into a plain path string.
            Dim tempvar As IGPValue = m_gpUtilities.UnpackGPValue(pParameter)

            ' Get Output File Location
            pParameter = paramvalues.Element(1)
            Dim OutputGDBFileParamValue As IGPValue = m_gpUtilities.UnpackGPValue(pParameter)

            Dim strInputXMLFile As String = tempvar.GetAsText()
            Dim strOutputGDBFile As String = OutputGDBFileParamValue.GetAsText()

            ' The comparison is case-insensitive, so "C:\data\Hydro.GDB" passes while
            ' "C:\data\hydro.mdb" fails. A path with a trailing separator such as "hydro.gdb\"
            ' also fails. The tool stops before opening anything.
            If Not strOutputGDBFile.ToLower().EndsWith(".gdb") Then
                message.AddError(2, "Please specify a file geodatabase and try again!")
                Return
            End If

            ' File.Exists returns False for an empty string or a directory path, so those are
            ' reported as missing too.
            If Not System.IO.File.Exists(strInputXMLFile) Then
                message.AddError(2, strInputXMLFile & " does not exist!")
                Return
            End If

            Dim gdeManager As New GXDE()
            Dim gdeimporter As Importer.GDEImporter = gdeManager.newGDEImporter()
            ' The connection parameters are built from the output path alone and are handed to the
            ' importer together with the XML file path.
            Dim defCnnxParams As ConnectionParams.WSConnectionParams = ConnectionParams.WSConnectionParamsFactory.getGDBWorkspaceConnection(strOutputGDBFile)
            ' The importer reports failure only through this Boolean and its own message
            ' collection, which the loop below copies into the tool's messages.
            Dim ret As Boolean = gdeimporter.Import(strInputXMLFile, defCnnxParams)
            If Not ret Then
                Dim msgs As GDEMsgs = gdeimporter.Messages
                ' Each library message is mapped by type: errors become code-2 errors, warnings
                ' become warnings, and informative messages become plain messages; any other type
                ' is dropped. If the collection is empty, the loop does nothing and the tool
                ' returns with no error added and out_complete unset.
                For i As Integer = 0 To msgs.Count - 1
                    Dim msg As GDEMsg = msgs(i)
                    If msg.Type = GDEMessageType.ERROR Then
                        message.AddError(2, msg.Message)
                    ElseIf msg.Type = GDEMessageType.WARNING Then
                        message.AddWarning(msg.Message)
                    ElseIf msg.Type = GDEMessageType.Informative Then
                        message.AddMessage(msg.Message)
                    End If
                Next
                Return
            End If

            ' Index 2 is the derived out_complete parameter from ParameterInfo. This line is
            ' reached only when Import returned True and nothing threw.
            pParameter = paramvalues.Element(2)
            pParameter.Value.SetAsText("True")

        Catch ex As Exception
            ' ToString includes the exception type and stack trace, not just the message, so the
            ' full detail reaches the tool's messages.
            message.AddError(2, ex.ToString)
        Finally
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' A new factory is created on each read and asked for the name registered under the
            ' same string that Name returns.
            Dim FunctionFact As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(FunctionFact.GetFunctionName("ImportFromXML"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
        ' Always True, so the tool performs no licence check before it runs.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Returning Nothing leaves the framework to use its default dialog for this tool.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function


    Public ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get

        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get

        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        ' Queries the IGPMessage interface on the message set and returns early if it is an error.
        ' Otherwise it does nothing, so the messages from InternalValidate pass through unchanged;
        ' if the interface query throws, the exception is only logged.
        Try
            Dim pMsgs As IGPMessage = Messages

            If pMsgs.IsError Then
                Return
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Stores a reference to the live value array rather than a copy. The next Validate or
            ' Execute call passes this array to InternalValidate.
            m_parameters = paramvalues

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
                              ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

End Class


''' <summary>
''' Function Helping user transform input xml file to a valid format for import
''' </summary>
''' <remarks></remarks>
<Guid("d3c61456-3ba0-4125-bf6c-919075ec467f")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHXMLExchangeTransform")> _
Public Class AHXMLExchangeTransform
    Implements IGPFunction2
    'Tool should provide These Values
    Private m_metaDataFile As String = "TransformXML_archydro.xml"
    ''' <summary>
    ''' The help context for this tool is one above the import tool's value and is returned the same
    ''' way through HelpContext.
    ''' </summary>
    Private m_helpContextID As Long = 60070003
    Private m_geoProcessor As IGeoProcessor
    Private m_gpUtilities As IGPUtilities
    Private m_parameters As IArray

    Public Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "TransformXML"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Transform XML"
        End Get
    End Property

    ''' <summary>
    ''' Builds four parameters: index 0 is the input XML, 1 is the stylesheet, 2 is the output file,
    ''' and 3 is the derived completion flag. Execute relies on these positions. As in the import
    ''' tool, this getter creates m_gpUtilities and returns Nothing after logging an exception.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                Dim paramArr As IArray = New ESRI.ArcGIS.esriSystem.Array()
                m_gpUtilities = New GPUtilities
                Dim inputFileParameter As IGPParameterEdit3 = Nothing
                Dim outputParameter As IGPParameterEdit3 = Nothing

                Dim pDomain As IGPFileDomain = Nothing

                'input xml file
                pDomain = New GPFileDomain
                pDomain.AddType("xml")
                inputFileParameter = ApConfigGP.GetGPParameterFile(pDomain, "", "input_xmlfile", "Input XML File for Transform", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(inputFileParameter)

                'input xsl file
                pDomain = New GPFileDomain

                ' Both .xsl and .xslt files are accepted as stylesheets.
                pDomain.AddType("xsl")
                pDomain.AddType("xslt")
                inputFileParameter = ApConfigGP.GetGPParameterFile(pDomain, "", "input_xslfile", "Input XSL File for Transform", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(inputFileParameter)

                ' output Transformed file
                outputParameter = ApConfigGP.GetGPParameterFile(Nothing, "", "output_file", "Output File (With Extension)", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                ' The output parameter is built with no domain, so any extension is allowed. The
                ' user supplies the extension as part of the path, and the path is passed through
                ' unchanged as the target of the transform.
                paramArr.Add(outputParameter)

                outputParameter = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                paramArr.Add(outputParameter)

                Return paramArr

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Follows the same sequence as the import tool: cache the definitions, swap in the values when
    ''' updateValues is True, run InternalValidate, then pass the result through UpdateMessages.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                             ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pMessages)
            Return pMessages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Unpacks the XML, stylesheet and output paths, confirms that both input files exist, asks the
    ''' GISXDE exporter to apply the stylesheet, and marks out_complete.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                       ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim m_gpMessages As IGPMessages

        Try
            m_gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim pParameter As IGPParameter
            ' Get input XML file parameter
            pParameter = paramvalues.Element(0)
            Dim xmlFileParamValue As IGPValue = m_gpUtilities.UnpackGPValue(pParameter)

            ' Get input XSL File
            pParameter = paramvalues.Element(1)
            Dim XSLFileParamValue As IGPValue = m_gpUtilities.UnpackGPValue(pParameter)

            ' Get Output File Location
            pParameter = paramvalues.Element(2)
            Dim OutputGDBFileParamValue As IGPValue = m_gpUtilities.UnpackGPValue(pParameter)

            Dim strInputXMLFile As String = xmlFileParamValue.GetAsText()
            Dim strInputXSLFile As String = XSLFileParamValue.GetAsText()
            ' Despite the variable name, this holds whatever output file path the user entered. No
            ' geodatabase check is made here.
            Dim strOutputGDBFile As String = OutputGDBFileParamValue.GetAsText()

            ' Missing input files are reported through AddError, so the tool returns with an
            ' error and out_complete stays unset.
            If Not System.IO.File.Exists(strInputXMLFile) Then
                message.AddError(2, strInputXMLFile & " does not exist!")
                Return
            End If

            ' The XML file is checked first, so when both inputs are missing only the XML file is
            ' reported.
            If Not System.IO.File.Exists(strInputXSLFile) Then
                message.AddError(2, strInputXSLFile & " does not exist!")
                Return
            End If

            Dim gdeManager As New GXDE()
            Dim gdeexporter As Exporter.GDEExporter = gdeManager.newGDEExporter()
            ' The stylesheet path comes first, then the source XML, then the output path. No
            ' result is read back, so a failure inside the exporter reaches the user only if it
            ' throws, in which case the Catch below reports it.
            gdeexporter.Transform(strInputXSLFile, strInputXMLFile, strOutputGDBFile)

            ' Index 3 is out_complete, and it is set only when Transform returned without
            ' throwing.
            pParameter = paramvalues.Element(3)
            pParameter.Value.SetAsText("True")

        Catch ex As Exception
            ' As in the import tool, the full exception text, including the stack trace, goes into
            ' the messages as a code-2 error.
            message.AddError(2, ex.ToString)
        Finally

        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim FunctionFact As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            ' The lookup key must match the string returned by Name in this class.
            Return CType(FunctionFact.GetFunctionName("TransformXML"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function


    Public ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get

        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get

        End Get
    End Property

    ''' <summary>
    ''' Identical to the import tool: it returns early on an error state, does nothing otherwise,
    ''' and only logs any exception thrown by the interface query.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim pMsgs As IGPMessage = Messages

            If pMsgs.IsError Then
                Return
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Keeps a reference to the current values, which the following InternalValidate calls
            ' in Validate and Execute receive as their first argument.
            m_parameters = paramvalues

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
                              ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

End Class
