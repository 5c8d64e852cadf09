' Defines a geoprocessing tool that imports an XML exchange file into a file geodatabase.
' ParameterInfo builds three positional parameters: the input XML file, the output workspace and a
' derived completion flag. Validate builds those definitions once, optionally stores the current
' values through UpdateParameters, and runs the utilities' internal validation. Execute reads
' parameters 0 and 1 as text, checks the .gdb suffix and that the XML file exists, then runs the
' importer. It routes importer messages into the tool's messages on failure and sets parameter 2
' on success. Execute relies on m_gpUtilities and m_parameters, which are assigned only by
' ParameterInfo, Validate or UpdateParameters.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.GISXDE

Imports Microsoft.VisualBasic
Imports System
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN
Imports ESRI.PRIREFEN.ArcGIS

''' <summary>
''' The three GUIDs give the COM class, interface and event identities, and the ProgId is the name
''' the class is registered under for COM creation.
''' </summary>
<ComClass("a0fdc996-ca0d-4751-8979-6ecb67ffa1dc", "6ac98c8c-0a96-47d9-99a1-2d4ce664556e", "ee191953-7142-48fa-a5b2-306028576719")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHXMLExchangeImport")> _
Public Class AHXMLExchangeImport
    Implements IGPFunction2

    ''' <summary>
    ''' Holds the definitions built by ParameterInfo on the first Validate call, then is replaced by
    ''' the live values array whenever UpdateParameters runs; Execute validates against whatever it
    ''' holds at that moment.
    ''' </summary>
    Dim m_parameters As IArray

    Private m_metaDataFile As String = "ImportfromXML_archydro.xml" 'gp will assign default one if the xml does not exist
    ''' <summary>
    ''' Returned through HelpContext as an Integer; 60070002 is below 2,147,483,647, so the
    ''' Long-to-Integer conversion does not overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60070002
    ''' <summary>
    ''' Created only inside ParameterInfo, so Validate and Execute can use it only after that
    ''' property has been read at least once.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_geoProcessor As IGeoProcessor

    Public Sub New()
        m_geoProcessor = New GeoProcessorClass()
    End Sub

#Region "Arguments"

    Public ReadOnly Property Name() As String
        Get
            ' Must stay equal to the name FullName passes to the function factory, or the tool's
            ' name and its registered name will differ.
            Return "ImportFromXML"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return "Import from XML"
        End Get
    End Property

    ' 1. Input XML file (file)
    ' 2. Output workspace (folder or geodatabase)
    ' 3. Output completed (boolean)


    Public ReadOnly Property ParameterInfo() As IArray
        Get
            Try
                ' The order of the Add calls fixes the element indexes 0, 1 and 2 that Execute
                ' reads by position.
                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.Array
                ' Input XML File
                m_gpUtilities = New GPUtilities

                Dim xmlFileDomain As IGPFileDomain = New GPFileDomain
                ' Restricts the file picker and validation to files with the xml extension.
                xmlFileDomain.AddType("xml")

                Dim inputGdb As IGPParameterEdit3 = ApConfigGP.GetGPParameterFile(xmlFileDomain, "", "input_xmlfile", "Input XML File for Import", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(inputGdb)

                ' Output workspace
                Dim outWorkspace As IGPParameterEdit3
                Dim workspaceDomain As IGPWorkspaceDomain = New GPWorkspaceDomain
                ' Allows only local database workspaces; Execute further rejects anything whose
                ' path does not end in .gdb.
                workspaceDomain.AddType(esriWorkspaceType.esriLocalDatabaseWorkspace)
                outWorkspace = New GPParameter
                With outWorkspace
                    .Name = "output_filegeodatabase"
                    .DisplayName = "Output File Geodatabase (.gdb)"
                    .DataType = New DEWorkspaceType
                    ' Gives the output parameter an empty value of the same workspace type, so it
                    ' holds a typed value before the user picks a path.
                    .Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = workspaceDomain
                End With
                parameters.Add(outWorkspace)

                'Output completed
                Dim outputCompleted As IGPParameterEdit3 = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                parameters.Add(outputCompleted)

                Return parameters
            Catch ex As Exception
                ' After logging, the Get falls through without a Return, so callers receive
                ' Nothing instead of a partial array.
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally
                ' Runs on both the success and error paths, forcing a collection and waiting for
                ' finalizers of the objects dropped here before the property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

#End Region

#Region "Validate"

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Try
            ' Builds the parameter definitions only on the first call; later calls reuse the
            ' stored array.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            ' UpdateParameters stores paramvalues into m_parameters, so the validation below then
            ' uses that array as its definitions.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim validateMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues,
                                                 updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, validateMsgs)

            ' On an exception the error is logged and the function ends without a Return, giving
            ' Nothing instead of a message set.
            Return validateMsgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Function

#End Region

#Region "Execute script"

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        Try
            ' The returned messages are discarded, so validation problems do not stop execution;
            ' the explicit checks below report the cases this tool handles.
            m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            'get the input workspace
            Dim paraXML As IGPParameter = paramvalues.Element(0)
            ' Unpacking resolves the parameter to its underlying value, so GetAsText below yields
            ' the path itself.
            Dim XMLsValue As IGPValue = m_gpUtilities.UnpackGPValue(paraXML)

            'output workspace
            Dim paraGDB As IGPParameter = paramvalues.Element(1)
            Dim gdbvalue As IGPValue = m_gpUtilities.UnpackGPValue(paraGDB)

            Dim xmlfile As String = XMLsValue.GetAsText()
            Dim gdb As String = gdbvalue.GetAsText()

            ' The comparison is case-insensitive, e.g. "C:\Data\Hydro.GDB" passes while
            ' "C:\Data\Hydro.mdb" gets error code 2 and no import is attempted.
            If Not gdb.ToLower().EndsWith(".gdb") Then
                message.AddError(2, "Please specify a file geodatabase and try again!")
            ElseIf Not IO.File.Exists(xmlfile) Then
                message.AddError(2, xmlfile & " does not exist!")
            Else
                Dim gdeImporter As Importer.GDEImporter = (New GXDE).newGDEImporter
                Dim gdbConn As ArcGISCommun.Workspaces.ConnectionParams.WSConnectionParams = ArcGISCommun.Workspaces.ConnectionParams.WSConnectionParamsFactory.getGDBWorkspaceConnection(gdb)
                ' A False result means the import failed; the importer's Messages collection
                ' carries the details copied out below.
                If gdeImporter.Import(xmlfile, gdbConn) = False Then

                    Dim gdeMsgs As ESRI.PRIREFEN.GISXDE.Message.GDEMsgs = gdeImporter.Messages
                    For i As Integer = 0 To gdeMsgs.Count - 1
                        Dim msg As ESRI.PRIREFEN.GISXDE.Message.GDEMsg = gdeMsgs(i)
                        ' Importer type 0 becomes an error, 1 a warning and 2 an informational
                        ' message; messages of any other type are dropped.
                        If msg.Type = 0 Then
                            message.AddError(2, msg.Message)
                        ElseIf msg.Type = 1 Then
                            message.AddWarning(msg.Message)
                        ElseIf msg.Type = 2 Then
                            message.AddMessage(msg.Message)
                        End If
                    Next
                Else
                    ' Element 2 is the derived completion flag and is set only on success; on
                    ' failure it keeps its prior value.
                    Dim outputOk As IGPParameter = paramvalues.Element(2)
                    outputOk.Value.SetAsText("True")
                End If

            End If

        Catch ex As Exception
            ' Any exception, including from the importer, is reported as a tool error with its
            ' full text instead of propagating to the host.
            message.AddError(2, ex.ToString())
        End Try
    End Sub

#End Region

#Region "Things should never changes for all scripts"

    Public ReadOnly Property FullName() As IName
        Get
            ' Resolves the tool through the toolbox's function factory using the same name that
            ' Name returns.
            Dim aGPFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return aGPFunctionFactory.GetFunctionName("ImportFromXML")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object
        Return Nothing 'The default renderer is used for all outputs in this example
    End Function

    Public ReadOnly Property HelpContext() As Integer
        Get
            Return Me.m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String
        Get
            ' The help context ID in m_helpContextID refers to a topic in this help file.
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean
        ' No license check is made; the tool reports itself as available unconditionally.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID
        Get
            ' Returning Nothing leaves the host to use its standard parameter dialog.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As UID Implements IGPFunction2.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements IGPFunction2.DisplayName
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute

    End Sub

    Public ReadOnly Property FullName1() As IName Implements IGPFunction2.FullName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer

    End Function

    Public ReadOnly Property HelpContext1() As Integer Implements IGPFunction2.HelpContext
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements IGPFunction2.HelpFile
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements IGPFunction2.IsLicensed

    End Function

    Public ReadOnly Property MetadataFile1() As String Implements IGPFunction2.MetadataFile
        Get

        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements IGPFunction2.Name
        Get

        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As IArray Implements IGPFunction2.ParameterInfo
        Get

        End Get
    End Property

#End Region

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            If CType(Messages, IGPMessage).IsError Then

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

        Try
            ' Only stores the current values array; no parameter values are changed here, and any
            ' exception is logged rather than raised.
            m_parameters = paramvalues

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate

    End Function

End Class
