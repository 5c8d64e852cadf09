' Adds an ArcMap command that computes parameter values for each feature of a line feature class
' and writes them into that class's attribute fields. OnClick reads the LineParams field
' definitions from the ArcHydroTools XML configuration and lets the user pick which parameters to
' compute. It then hands control to ComputeLineParamsWp, which pulls in related parameters,
' gathers the layers they need and asks for the line layer through FindLayersR.
' ComputeLineParamsWk builds one custom operator object per parameter from its CUSTOPNAME. For
' each line feature, ExtParametersByLine runs those operators, and the results are formatted and
' stored inside an edit session. The map, view and parameter fields are filled by OnClick and read
' by the later steps, so ComputeLineParamsWk relies on OnClick having run first.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor


''' <summary>
''' The ComClass attribute exposes the command to COM under the three GUID constants below, which is
''' how ArcMap finds and creates it.
''' </summary>
<ComClass(CmdComputeLineParameter.ClassId, CmdComputeLineParameter.InterfaceId, CmdComputeLineParameter.EventsId)> _
Public Class CmdComputeLineParameter
    Inherits BaseCommand

    'define parameter defined to compute
    Private m_paramApFields As ApFields

    ''' <summary>
    ''' Maps each required parameter's TagName to its COMPMETHOD string. It is rebuilt from scratch
    ''' on every run of ComputeLineParamsWp.
    ''' </summary>
    Private m_paramCompMethods As Hashtable

    Private m_globaldatapath As String
    Private m_activenode As String

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "fa2d9174-8e88-46bc-b18a-e990f31a9dd1"
    Public Const InterfaceId As String = "e2e00afc-b7b3-468a-83a5-222bd57cbde2"
    Public Const EventsId As String = "011c01b2-b065-4b16-95c7-8d5a5712428f"
#End Region

#Region "Component Category Registration"
    ''' <summary>
    ''' Called during COM registration so the class is entered in the ArcMap commands component
    ''' category and appears in the ArcMap customize lists.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Reverses Reg when the assembly is unregistered from COM.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_utilsGen As ApUtilsGen
    Private m_helpTopic As String

    ''' <summary>
    ''' Fills the BaseCommand caption, message, tooltip and category. m_name comes from the runtime
    ''' type name, so it stays unique and is not localized.
    ''' </summary>
    Sub New()
        m_utilsGen = New ApUtilsGen

        Try
            m_category = "Arc Hydro Tools" 'localizable text
            m_caption = "Compute Line Parameters" 'localizable text
            m_message = m_caption
            m_toolTip = m_caption
            m_name = Me.GetType.Name 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub 'New

    ''' <summary>
    ''' Keeps the application and document only when hosted by ArcMap. Any other hook leaves m_app
    ''' and m_doc unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            If (TypeOf hook Is IMxApplication) Then
                'Initialize m_app. 
                m_app = hook
                m_doc = m_app.Document
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point when the user clicks the command: it checks the framework, loads the
    ''' configuration, lets the user choose parameters, then runs the computation.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try


            ' no XML, no deal.
            If Not ApConfig.ApFrameworkLoaded(m_app, False, Me.GetType.ToString) Then
                Exit Sub
            Else
                ' xml will be either loaded or freshly created
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ' load/create ArcHydroTools extension's XML file		
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If
            End If

            ' Bit 2 of the debug level turns on tracing of the configuration state to the log.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            End If

            ' happy pathway is assured here
            m_doc = m_app.Document
            ' The focus map is read again on every click, so a map switched since the last run is
            ' the one processed.
            m_map = m_doc.FocusMap
            m_mouseCursor = New ESRI.ArcGIS.Framework.MouseCursorClass
            ' The map is also kept as an IActiveView so ComputeLineParamsWk can refresh the
            ' display after storing values.
            m_activeView = CType(m_map, IActiveView)

            'make sure that XML file contains parameters to be handled
            Dim paramApFieldsNode As Xml.XmlNode
            ' Looks for the LineParams function node and its ApFields child whose TagName
            ' attribute is ApFields. Without it there is nothing to compute, and the command stops
            ' with a message.
            paramApFieldsNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), _
                                                        "LineParams", "ApFields[@TagName='ApFields']", "", "")

            If Not (paramApFieldsNode Is Nothing) Then
                'create a collection of parameters to be computed
                m_paramApFields = ApConfigWork.apProgMgr.GetApFields(paramApFieldsNode)

            Else
                MsgBox("LineParams node not defined under ApFunctions.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            'call this form to ask user to choose which parameters to compute
            Dim selectParamsForm As New FormSelectParameters
            ' The form shows every configured parameter. After it closes, cApFields holds the
            ' collection whose Required flags mark the user's choices, and selectionCount says how
            ' many were ticked.
            selectParamsForm.init(m_paramApFields, 0, False)
            selectParamsForm.ShowDialog()
            If selectParamsForm.bCancelled Then
                selectParamsForm.Close()
                Exit Sub
            Else
                ' The form's collection replaces the configured one, so the later steps see the
                ' Required flags the user set.
                m_paramApFields = selectParamsForm.cApFields
                Dim iSelectedParams As Integer
                iSelectedParams = selectParamsForm.selectionCount
                selectParamsForm.Close()

                ApConfigWork.apProgMgr.SetMsg(iSelectedParams & " parameter(s) selected.")

                ' Lets the UI repaint after the dialog closes and before the long computation
                ' starts.
                System.Windows.Forms.Application.DoEvents()
                ' Silent is 0, so the final result text from ComputeLineParamsWk is shown in a
                ' message box.
                ComputeLineParamsWp(0)
            End If

        Catch ex As Exception
            ' StrComp compares the message text with "20000". A message equal to 20000 is treated
            ' as a quiet stop and shows nothing; any other message is shown.
            If StrComp(ex.Message, 20000, vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, Me.m_caption)
            End If
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' The command is always enabled; missing framework or configuration is reported only when it
    ''' is clicked.
    ''' </summary>
    Public Overrides ReadOnly Property [Enabled]() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Works out the full set of parameters and input layers, asks for the line layer, then calls
    ''' ComputeLineParamsWk. When silent is 0 its result text is shown; any other value suppresses
    ''' it.
    ''' </summary>
    Private Sub ComputeLineParamsWp(ByVal silent As Integer)
        Try

            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If


            Dim LinesApLayers As New ApLayers
            Dim PolysApLayers As New ApLayers

            Dim linesApFields As New ApFields


            m_paramCompMethods = New Hashtable

            ' check if a parameter has a related parameter
            Dim RelatedParams As New ApFields
            ' Each parameter the user selected may name others under a RelatedParams ApLayer.
            ' Those are looked up by TagName, forced to Required and collected, and the same is
            ' done one level further for their own RelatedParams. Example: if A lists B and B
            ' lists C, selecting only A marks B and C as required too. Tags not present in
            ' m_paramApFields are ignored.
            For Each paramApField As ApField In m_paramApFields.Values
                If paramApField.Required Then
                    If Not paramApField.ApLayers Is Nothing Then
                        If Not paramApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                            Dim relatedApLayer As ApLayer = paramApField.ApLayers.GetApLayerByTagName("RelatedParams")

                            If Not relatedApLayer Is Nothing Then
                                For Each apFieldRelated As ApField In relatedApLayer.Fields.Values
                                    Dim apFieldCurrent As ApField = m_paramApFields.GetApFieldByTagName(apFieldRelated.TagName)
                                    If Not apFieldCurrent Is Nothing Then

                                        If Not apFieldCurrent.ApLayers Is Nothing Then
                                            Dim apLayerRelatedCurrent As ApLayer = apFieldCurrent.ApLayers.GetApLayerByTagName("RelatedParams")
                                            If Not apLayerRelatedCurrent Is Nothing Then
                                                For Each apFieldRelated_Related As ApField In apLayerRelatedCurrent.Fields.Values

                                                    Dim apField_Related As ApField = m_paramApFields.GetApFieldByTagName(apFieldRelated_Related.TagName)
                                                    If Not apField_Related Is Nothing Then
                                                        apField_Related.Required = True
                                                        RelatedParams.Add(apField_Related, apField_Related.TagName)
                                                    End If

                                                Next
                                            End If
                                        End If

                                        apFieldCurrent.Required = True
                                        RelatedParams.Add(apFieldCurrent, apFieldCurrent.TagName)
                                    End If

                                Next
                            End If
                        End If
                    End If
                End If
            Next

            ' Every configured parameter is then added as well, whether selected or not, so
            ' RelatedParams ends up holding the related ones first and then the full set.
            For Each paramApField As ApField In m_paramApFields.Values
                RelatedParams.Add(paramApField, paramApField.TagName)
            Next

            ' Only Required parameters go into linesApFields and the layer list. AllowNull is
            ' switched to yes for every parameter in the collection.
            For Each apFieldLine As ApField In RelatedParams.Values

                apFieldLine.AllowNull = ApConfigWork.ApInt2bool.yes
                'check to see if parameters to be computed based on lines
                '       fields with ApLayers no assigned are assumed to be line-computed
                If apFieldLine.Required Then
                    linesApFields.Add(apFieldLine, apFieldLine.TagName)

                    ' Store the computation method for the current parameter in a hash table
                    Dim dParam As dCollection = apFieldLine.GetAdditionalParams("", ";", "=", False)
                    ' Hashtable.Add raises an exception if the same TagName arrives twice; the
                    ' outer Catch then shows that message.
                    m_paramCompMethods.Add(apFieldLine.TagName, dParam.GetValueString("COMPMETHOD", ""))

                    'Update the applayers collection if required
                    Dim fieldApLayers As ApLayers
                    fieldApLayers = apFieldLine.ApLayers
                    'load applayers from field collection

                    Dim curApLayer As ApLayer
                    ' A parameter that carries its own ApLayers contributes them all. A parameter
                    ' without ApLayers can instead name one geodataset layer through its APLAYER
                    ' additional parameter. An empty or blank APLAYER adds nothing.
                    If Not fieldApLayers Is Nothing Then
                        If fieldApLayers.Count > 0 Then
                            For Each curApLayer In fieldApLayers.Values
                                LinesApLayers.Add(curApLayer, curApLayer.TagName)
                            Next
                        End If
                    Else
                        'create the AP layer named by APLAYER
                        If Not dParam Is Nothing Then
                            If Trim(dParam.GetValueString("APLAYER", "")) <> "" Then
                                curApLayer = LinesApLayers.Create(dParam.GetValueString("APLAYER", ""), True, ApLayer.ApLayerType.GeoDataset)
                                LinesApLayers.Add(curApLayer, curApLayer.TagName)
                            End If
                        End If
                    End If

                End If
            Next


            Dim sMsg As String = ""
            Dim cApLayers As ApLayers = Nothing
            ' FindLayersR returning 1 stops without a message, and 0 continues. Any other code
            ' shows sMsg, for example code 2 with the "FindLayers,-192" text produced by an
            ' exception.
            Select Case Me.FindLayersR(cApLayers, linesApFields, sMsg)
                Case 1
                    Exit Sub
                Case 0
                    Dim lineApLayer As ApLayer
                    ' The Line layer chosen by the user now carries the fields it was matched
                    ' against. Those fields replace linesApFields.
                    lineApLayer = cApLayers.GetApLayerByTagName("Line")
                    linesApFields = lineApLayer.Fields

                    ' Extra input layers are resolved only when some parameter asked for them. The
                    ' settings are keyed by resource strings, and the map name is passed so the
                    ' layer choice is limited to that map.
                    If LinesApLayers.Count > 0 Then
                        Dim dParams As New dCollection
                        dParams.Add(Caption, ApConfigWork.apProgMgr.GetResString(101))  'caption
                        dParams.Add(ApConfig.AppPath() & ApConfigAHT.helpFileName, ApConfigWork.apProgMgr.GetResString(135))  'helpfile
                        dParams.Add(m_caption, ApConfigWork.apProgMgr.GetResString(102))  'title
                        dParams.Add(1, ApConfigWork.apProgMgr.GetResString(105))  'filterflag
                        dParams.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(103))  'filterthemes
                        dParams.Add(ApConfig.ConfigNodeName("StreamStats.xml"), ApConfigWork.apProgMgr.GetResString(131))  'filterthemes

                        Dim dLayers As dCollection
                        ' The returned collection holds the resolved ApLayers at position 0 and an
                        ' ApError at position 1. A Nothing result is treated as failure.
                        dLayers = ApConfigWork.apProgMgr.GetApLayersByCollection(LinesApLayers, dParams)

                        If dLayers Is Nothing Then
                            Throw New ApplicationException("Problem with input themes.  Operation cancelled!")
                        End If


                        LinesApLayers = CType(dLayers.GetValue(0), ApLayers)

                        ' With no layers returned, the error decides the outcome. Message "20000"
                        ' stops quietly, the same quiet code OnClick skips. Any other message is
                        ' thrown with the error text in front. An empty layer collection is also
                        ' an error.
                        If LinesApLayers Is Nothing Then
                            Dim pApError As ApError

                            pApError = dLayers.GetValue(1)

                            If Not pApError Is Nothing Then
                                Dim sErrMsg As String = "Problem with input themes.  Operation cancelled!"
                                If pApError.Message <> "20000" Then
                                    sErrMsg = pApError.ToString & " " & sErrMsg
                                    Throw New ApplicationException(sErrMsg)
                                End If
                                Exit Sub
                            End If
                        Else
                            If LinesApLayers.Count = 0 Then
                                Throw New ApplicationException("Problem with input layers,Operation cancelled!")
                            End If

                        End If
                    End If

                    ' The Line layer is added last so ComputeLineParamsWk can fetch it by tag
                    ' alongside the lookup layers.
                    LinesApLayers.Add(lineApLayer, lineApLayer.TagName)

                    Dim sMsg_o As String

                    ' The full RelatedParams set is passed. ComputeLineParamsWk filters it down to
                    ' the Required entries itself. PolysApLayers is still empty here.
                    sMsg_o = Me.ComputeLineParamsWk(LinesApLayers, Caption, RelatedParams, PolysApLayers)
                    If sMsg_o <> "" Then
                        If silent = 0 Then
                            MsgBox(sMsg_o, MsgBoxStyle.Information, Caption)
                        End If
                    End If
                    Exit Sub

                Case Else
                    If sMsg <> "" Then
                        ApConfigG.ShowMessage(sMsg)
                    End If
                    Exit Sub
            End Select

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "ComputeLineParameterWp")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns the status code from ApConfig.FindApLayers: 0 to continue, 1 to stop, or 2 when an
    ''' exception is caught. cApLayers is ByRef, so a new collection created here is visible to the
    ''' caller.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef apFieldsLine As ApFields, _
                                   ByRef sMsg As String) As Integer

        Dim CurTime As Long
        CurTime = DateTime.Now.Ticks
        Dim IFL_O As Integer = 0

        Try

            Dim pWorkMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            Dim lineApLayer As ApLayer

            'cCreate a local pointer to ApLayers Collection to preserve the input collection 
            If cApLayers Is Nothing Then
                ' A "Line" ApLayer carrying the parameter fields is added so the layer dialog asks
                ' for one line layer whose fields match them.
                cApLayers = New ApLayers
            End If

            '   Add the line TableN
            lineApLayer = cApLayers.Create("Line", True)

            lineApLayer.Fields = apFieldsLine
            cApLayers.Add(lineApLayer, lineApLayer.TagName)

            Dim iUseCustForm As Integer = 0

            ' Layout settings for the generated layer dialog: one column, 5 units between
            ' controls, minimum widths of 100 for inputs and 60 for labels, and 0.8 as the
            ' character-to-width factor.
            Dim sTitle As String = m_caption
            Dim sXMLConfigFilePath As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sFormTitle As String = m_caption
            Dim iVerify As Integer = 0
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1

            Dim apForm_sc As ApForm = Nothing
            ' With iUseCustForm at 0 no ApUserForm is built and Nothing is passed as the form.
            Select Case iUseCustForm
                Case 0
                    apForm_sc = Nothing
                Case Else
                    apForm_sc = New ApUserForm
                    If iUseCustForm = 1 Then
                        iUseDescName = 1
                    Else
                        iUseDescName = 0
                    End If

            End Select

            ' The final argument and the layout values are passed straight through. sMsg is ByRef
            ' and receives any text the call returns.
            IFL_O = ApConfig.FindApLayers(cApLayers, sXMLConfigFilePath, sMsg, sTitle, sHelpFile, sFormTitle, _
                                          iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, _
                                          iMinLabelWidth, dChar2Width, iUseDescName, apForm_sc, 1)

            FindLayersR = IFL_O

        Catch ex As Exception

            IFL_O = 2
            sMsg = "FindLayers,-192 " & ex.Message
            FindLayersR = IFL_O

        End Try
    End Function

    ''' <summary>
    ''' Computes and stores the required parameters for each selected feature of the Line layer. It
    ''' returns a status text: a success line, a cancel notice, a selection failure, the exception
    ''' text, or an empty string when the user declines to process every feature.
    ''' </summary>
    Public Function ComputeLineParamsWk(ByVal apLayers As ApLayers, _
                                      ByVal title As String, _
                                      ByVal cApFields As ApFields, _
                                      Optional ByVal ApLayersIndexed As ApLayers = Nothing) As String
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureCur As IFeatureCursor
        Dim sCompMethod As String
        Dim pWorkSpace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pProgDlg As ESRI.ArcGIS.Framework.IProgressDialog2
        Dim lSelCount As Long
        Dim pSelection As ISelectionSet
        Dim bIsAll As Boolean
        Dim dSupportingData As New dCollection
        Dim pExtractParams As New ExtractParams
        Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel

        Try

            Dim sMsg As String

            Dim pApLayer As ApLayer
            ' The Line layer must be present in apLayers. Without it the next statements fail and
            ' the Catch returns the exception text.
            pApLayer = apLayers.GetApLayerByTagName("Line")


            Dim pFeatureLayer As IFeatureLayer

            pFeatureLayer = pApLayer.pLayer

            pFeatureClass = pFeatureLayer.FeatureClass

            ' Field indexes are refreshed against the actual feature class before any values are
            ' written.
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            pApLayer.Fields.GetApFieldByTagName("HYDROID")

            ' Now let's check the spatial reference of the LineClass and the project file
            Dim pFLLineSp As ISpatialReference2
            ' The line class's spatial reference is read. When it has none, the map's spatial
            ' reference is taken instead.
            pFLLineSp = CType(pFeatureClass, IGeoDataset).SpatialReference

            Dim pGxMapSpRef As ISpatialReference2
            If pFLLineSp Is Nothing Then
                pGxMapSpRef = m_map.SpatialReference
            End If

            Dim requiredApFields As New ApFields
            ' Only parameters still flagged Required are processed. This includes related
            ' parameters forced on in ComputeLineParamsWp.
            For Each requiredApField As ApField In cApFields.Values
                If requiredApField.Required Then
                    requiredApFields.Add(requiredApField, requiredApField.TagName)
                End If
            Next




            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
            pDataset = pFeatureClass
            Dim missingApFields As New ApFields
            For Each requiredApField As ApField In requiredApFields.Values
                ' A field counts as missing when its Name is not found in the feature class.
                ' Missing fields are passed to AllFieldsOk together with the line layer and its
                ' workspace.
                If pFeatureClass.Fields.FindField(requiredApField.Name) < 0 Then
                    missingApFields.Add(requiredApField, requiredApField.Name)
                End If
            Next

            If missingApFields.Count > 0 Then
                ApConfigWork.pApProgMgr.pUtils.AllFieldsOk(ApConfigWork.pApp, pApLayer, missingApFields, _
                                    pDataset.Workspace, "")
            End If

            ' need the pApLayers for lookup table lookup
            For Each curApField As ApField In requiredApFields.Values

                If Not curApField.ApLayers Is Nothing Then
                    If curApField.ApLayers.Count > 0 Then
                        Dim apLayers_C As ApLayers
                        apLayers_C = curApField.ApLayers
                        For Each pApLayer_S As ApLayer In apLayers_C.Values
                            Dim pApLayer_s1 As ApLayer
                            pApLayer_s1 = apLayers.GetApLayerByTagName(pApLayer_S.TagName)
                            If Not pApLayer_s1 Is Nothing Then
                                If Not pApLayer_s1.pLayer Is Nothing Then
                                    pApLayer_S.pLayer = pApLayer_s1.pLayer
                                Else
                                    pApLayer_S.pTable = pApLayer_s1.pTable


                                End If
                            End If
                        Next
                    End If
                End If
            Next

            Dim pWshParams As New dCollection

            ' One WshParam is built per required parameter from its COMPMETHOD and CUSTOPNAME
            ' additional parameters.
            For Each curApField As ApField In requiredApFields.Values
                Dim pWshParam As New WshParam
                'read the computation method
                Dim dParams As dCollection = curApField.GetAdditionalParams("", ";", "=", False)
                If Not dParams Is Nothing Then
                    sCompMethod = dParams.GetValueString("COMPMETHOD", "")
                End If
                pWshParam.init(curApField.Name, sCompMethod)

                Dim sCustOpName As String
                sCustOpName = dParams.GetValueString("CUSTOPNAME", "")


                ' A parameter without CUSTOPNAME is switched off with a message. It remains in
                ' requiredApFields, but no operator fills it, so its value stays blank and nothing
                ' is written for it.
                If Trim(sCustOpName) = "" Then
                    curApField.Required = False
                    MsgBox("Custom operation CUSTOPNAME not defined in the XML for the parameter " & curApField.TagName & ". This parameter will not be computed.", MsgBoxStyle.OkOnly, m_caption)
                Else
                    Dim pOperator As IWSHParamOp
                    Try
                        ' CUSTOPNAME is used as a COM ProgID. If creation fails and the name
                        ' contains WSHPTOOLS9, the name is uppercased and that part replaced
                        ' before a second try. For example, "WshpTools9.Op" becomes
                        ' "ESRI.PRIREFEN.WSHPTOOLS.OP".
                        pOperator = CreateObject(sCustOpName)

                    Catch ex As Exception
                        pOperator = Nothing
                        If UCase(sCustOpName).Contains("WSHPTOOLS9") Then
                            Try
                                sCustOpName = Replace(UCase(sCustOpName), "WSHPTOOLS9", "ESRI.PRIREFEN.WSHPTOOLS")
                                pOperator = TryToCreateObject(sCustOpName)


                            Catch exi1 As Exception
                                pOperator = Nothing
                            End Try
                        End If


                    End Try

                    ' When neither attempt produced an operator, the parameter is switched off and
                    ' reported, and no WshParam is added for it.
                    If pOperator Is Nothing Then
                        curApField.Required = False
                        MsgBox("Custom operation " & sCustOpName & " used to compute parameter " & curApField.TagName & " not found. This parameter will not be computed.", MsgBoxStyle.OkOnly, m_caption)
                    Else
                        pWshParam.pOperator = pOperator
                        ' The supporting data passed to every operator carries the map, the
                        ' program manager and the required fields. The current feature is added
                        ' later, under LFEATURE, inside the loop.
                        dSupportingData.Add(m_map, "MAP")
                        dSupportingData.Add(ApConfigWork.apProgMgr, "PROGMGR")

                        'give the custom operators access to the required fields
                        dSupportingData.SetValue(requiredApFields, "CAPFIELDS")

                        pWshParams.Add(pWshParam, pWshParam.sKeys)
                    End If
                End If
            Next

            Dim inFeature As IFeature

            ' A non-empty return means the selection could not be read. bIsAll comes back True
            ' when nothing is selected, and the cursor then covers every feature. Declining that
            ' case returns an empty string, so no message follows.
            If ApConfig.GetSelectionFeatureLayer(pFeatureLayer, pFeatureCur, lSelCount, pSelection, bIsAll) <> "" Then
                sMsg = "Could not get the selection set for " & pApLayer.Name & "."

                Return sMsg
            End If
            If bIsAll Then
                If (MsgBox("There are no selected features in the layer " & pApLayer.Name & "." & Chr(13) & Chr(10) & "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption) = MsgBoxResult.Cancel) Then
                    Return ""
                End If
            End If

            pWorkSpace = pDataset.Workspace

            ' All writes happen inside an editor session and operation on the line class's
            ' workspace. They are saved when the session is stopped with True.
            ApConfigWork.Editor.StartEditing(pWorkSpace)

            'start edit operation
            ApConfigWork.Editor.StartOperation()

            pTrackCancel = New ESRI.ArcGIS.Display.CancelTrackerClass

            Dim pProgDlgF As ESRI.ArcGIS.Framework.IProgressDialogFactory

            pProgDlgF = New ESRI.ArcGIS.Framework.ProgressDialogFactoryClass
            pProgDlg = pProgDlgF.Create(pTrackCancel, 0)
            pProgDlg.Description = "Computing Line Parameters..."
            pProgDlg.Title = m_caption
            pProgDlg.Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
            pProgDlg.CancelEnabled = True

            Dim iFeatureCounter As Integer = 0
            Dim iCounter As Int64 = 0
            inFeature = pFeatureCur.NextFeature
            ' Each pass checks the cancel tracker first. Cancelling stops the operation and saves,
            ' so features already stored are kept.
            Do While Not inFeature Is Nothing
                If Not pTrackCancel Is Nothing Then
                    If Not pTrackCancel.Continue Then
                        ApConfigWork.Editor.StopOperation("")
                        ApConfigWork.Editor.StopEditing(True)
                        ComputeLineParamsWk = "Operation cancelled by the user."
                        Exit Function
                    End If

                End If

                iFeatureCounter += 1
                Dim bParamNotToBeComp As Boolean = False

                ApConfigWork.apProgMgr.SetMsg("Processing feature " & iFeatureCounter & " of " & lSelCount & "...")

                dSupportingData.SetValue(inFeature, "LFEATURE")


                Dim sMsgT As String

                ' The Boolean result is turned into "True" or "False" by the String assignment and
                ' back by CBool. A False result, meaning an exception inside the operators, aborts
                ' the whole run for this feature's OID.
                sMsgT = ExtParametersByLine(ApConfigWork.apProgMgr, requiredApFields, sMsg, pWshParams, dSupportingData)
                If Not CBool(sMsgT) Then
                    Throw New ApplicationException("Line parameters could not be computed for feature " & inFeature.OID & ".")
                End If


                ' Only update the feature that has parameters computed. Otherwise, may need to change the output file to give better user feed back by removing such features from the file.
                For Each curApField As ApField In requiredApFields.Values
                    If curApField.index < 0 Then
                        curApField.index = inFeature.Fields.FindField(curApField.Name)
                    End If
                    If curApField.index > 0 Then
                        bParamNotToBeComp = True
                        If Trim(curApField.Value) <> "" Then
                            Dim pV As String
                            pV = curApField.Value
                            ' Numeric results are formatted when the field has a FORMAT additional
                            ' parameter. For example, 12.3456 with FORMAT "0.00" is written as
                            ' "12.35". Non-numeric values are written unchanged.
                            If IsNumeric(pV) Then
                                Dim sFormat As String
                                sFormat = ""
                                Dim dWshParams As dCollection = curApField.GetAdditionalParams("", ";", "=", False)

                                If Not dWshParams Is Nothing Then
                                    sFormat = dWshParams.GetValueString("FORMAT", "")
                                End If

                                If sFormat <> "" Then
                                    pV = Format(CDbl(pV), sFormat)
                                End If
                            End If
                            inFeature.Value(curApField.index) = pV
                        End If
                    End If
                Next
                If bParamNotToBeComp Then
                    inFeature.Store()
                    iCounter += 1
                    ' Every 1000 stored features, the edit session is saved and reopened and
                    ' garbage collection is forced. With 2500 stored features, saves happen at
                    ' 1000 and 2000, and the last 500 are saved after the loop.
                    If iCounter = 1000 Then
                        ApConfigWork.Editor.StopOperation("")
                        ApConfigWork.Editor.StopEditing(True)

                        ApConfigWork.Editor.StartEditing(pWorkSpace)
                        ApConfigWork.Editor.StartOperation()
                        iCounter = 0
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                End If

                inFeature = pFeatureCur.NextFeature

            Loop
            ApConfigWork.Editor.StopOperation("")
            ApConfigWork.Editor.StopEditing(True)

            ' Operators can leave a message under MSG in the supporting data, and it is shown once
            ' after all features are processed.
            sMsg = CStr(dSupportingData.GetValueString("MSG", ""))
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
            End If

            If Not pFeatureCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                pFeatureCur = Nothing
            End If

            ' When a selection existed, it is put back on the layer after editing.
            If Not bIsAll Then
                Call ApConfig.ReAssignSelectionSet(m_map, pFeatureLayer, pSelection)
            End If

            m_activeView.Refresh()

            ComputeLineParamsWk = "Compute Line Parameters successfully completed!"

            Exit Function
        Catch Except As Exception
            ' On an exception, the open session is stopped without saving. Batches already saved
            ' at 1000-feature boundaries stay in the data.
            If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            ComputeLineParamsWk = Except.ToString

            Exit Function

        Finally

            ' Runs on every exit path: it hides the progress dialog and releases the COM cursor,
            ' workspace and feature class. The cursor was already released and set to Nothing on
            ' the success path, so it is skipped then.
            If Not pProgDlg Is Nothing Then
                pProgDlg.HideDialog()
            End If

            pTrackCancel = Nothing
            pProgDlg = Nothing


            If Not pFeatureCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                pFeatureCur = Nothing
            End If

            If Not pWorkSpace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkSpace)
                pWorkSpace = Nothing
            End If

            If Not pFeatureClass Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Returns the COM object for the ProgID, or Nothing when creation throws.
    ''' </summary>
    Public Function TryToCreateObject(ByVal sOpName As String) As Object

        Try

            Return CreateObject(sOpName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the operators for one feature. Every field value is cleared first, then each field's
    ''' WshParam is evaluated with the supporting data, and the results are read back from the field
    ''' Values afterwards. It returns False only if an exception occurs.
    ''' </summary>
    Public Function ExtParametersByLine(ByVal pProgmgr As ApProgworkMgr, _
                                          ByVal cApFields As ApFields, _
                                          Optional ByVal strMsg As String = "", _
                                          Optional ByVal dWshParams As dCollection = Nothing, _
                                          Optional ByVal dSupportingData As dCollection = Nothing) As Boolean

        Dim curApField As ApField
        Try
            For Each curApField In cApFields.Values
                curApField.Value = ""
            Next

            If Not dWshParams Is Nothing Then
                For Each curApField In cApFields.Values
                    ' Operators are looked up by field Name. A field gets a value only if its
                    ' WshParam was added under a key equal to that name; otherwise it keeps the
                    ' empty value set above.
                    Dim pOp As WshParam = CType(dWshParams.GetValue(curApField.Name), WshParam)
                    If Not pOp Is Nothing Then
                        pOp.Evaluate(Nothing, cApFields, False, "", dSupportingData, Nothing, Nothing)
                    End If
                Next
            End If

            Return True

        Catch Except As Exception
            Return False
        Finally
            curApField = Nothing
        End Try
    End Function


End Class
