' Drives a layer-selection form for one map: init (after initProgMgr, which sets the path
' separator) splits the configured layers into input and output sets, MakeControlArray collects
' the form's numbered combo boxes and output text boxes, and FillStandardControls fills them and
' attaches change handlers. While the user edits, cboInputsMgr and VerifyRasterName validate each
' choice and keep cLastLayerArray so a rejected combo choice can be undone. On OK, InputProcessor
' checks output names against the map and the target workspace, then copies the chosen candidate
' into each input layer. It also merges extra parameters from the cLayersOrg copy made by
' SetApLayersOrg, creates, clears or confirms output datasets through the OutputFeatureLayerMgr,
' OutputShapefileMgr and OutputTableLayerMgr helpers, and writes each layer back to its XML node.
' InputProcessor returns 0 to continue; 1, 5, 6, -10 and 10 mark the different stop conditions.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.PRIREFEN.ApFramework
Public Class ApInputProcessor

    ''' <summary>
    ''' Scratch string shared by several methods: FillStandardControls builds tooltip paths in it
    ''' and SeperateInputOutput reads a program parameter into it, so its value means nothing
    ''' between calls.
    ''' </summary>
    Private s As String
    ''' <summary>
    ''' Public setting that callers may read or set; nothing in this class reads it.
    ''' </summary>
    Public iInputFormType As Integer
    ''' <summary>
    ''' Raster output names longer than this many characters are rejected by RasterNameOK, and
    ''' VerifyRasterName cuts the text to this length: a 14-character name such as "flowaccumulat1"
    ''' fails, while the 13-character "flowaccumulat" passes.
    ''' </summary>
    Private Const RasterNameMaxLength As Integer = 13
    ''' <summary>
    ''' Receives the error text that pUtils.AllFieldsOk writes while InputProcessor checks input and
    ''' output fields; InputProcessor shows it when the field check fails.
    ''' </summary>
    Public sErrMsg As String

    '1. Load stardard controls
    '2. If need special controls, add them as well
    '3. process input

    Public bLoading As Boolean
    ''' <summary>
    ''' Character count of the longest alias among the layers or their candidate layers, as found by
    ''' SeperateInputOutput.
    ''' </summary>
    Public iInputWidth As Integer
    ''' <summary>
    ''' Character count of the longest layer description; SeperateInputOutput only ever raises it,
    ''' so a larger value set by a caller beforehand is kept.
    ''' </summary>
    Public iLabelWidth As Integer
    ''' <summary>
    ''' Longest layer description found by SeperateInputOutput; a non-empty starting value
    ''' suppresses the seeding from the first layer but is still replaced by any longer description.
    ''' </summary>
    Public sMaxLabel As String = ""
    ''' <summary>
    ''' Longest alias found by SeperateInputOutput, taken from the candidate layers when a layer has
    ''' any and from the layer itself otherwise.
    ''' </summary>
    Public sMaxInput As String = ""
    ''' <summary>
    ''' Every layer handed to init; SeperateInputOutput splits this collection by ForInput into
    ''' cInputLayers and cOutputLayers.
    ''' </summary>
    Public cLayers As ApLayers
    ''' <summary>
    ''' Copy of the original layer set keyed by TagName, built by SetApLayersOrg; InputProcessor
    ''' looks each processed layer up here to merge back the AdditionalParams and field parameters.
    ''' If it was never built, the merge steps fail inside their own Try blocks and are skipped.
    ''' </summary>
    Public cLayersOrg As ApLayers
    ''' <summary>
    ''' Shared flag: InputProcessor stores each LayerExistsInMap result here, and OutputShapefileMgr
    ''' passes it ByRef to MakeSureDirExist, so its value after a run depends on which of these ran
    ''' last.
    ''' </summary>
    Public bOK As Boolean
    ''' <summary>
    ''' Layers with ForInput set; the position of a layer in this collection matches the index of
    ''' the combo box it is bound to.
    ''' </summary>
    Public cInputLayers As ApLayers
    ''' <summary>
    ''' Layers with ForInput cleared; the position of a layer in this collection matches the index
    ''' of the output text box it is bound to.
    ''' </summary>
    Public cOutputLayers As ApLayers
    ''' <summary>
    ''' XPath separator, set to "/" only by initProgMgr; init joins strMapViewPath with it, so
    ''' initProgMgr has to run before init or the path is built without separators.
    ''' </summary>
    Private K_S As String
    Private iFormWidth As Integer
    ''' <summary>
    ''' Shared loop variable: SeperateInputOutput iterates with it and cboInputsHandler stores the
    ''' tag of the combo being changed in it.
    ''' </summary>
    Private oApLayer As ApLayer
    ''' <summary>
    ''' Input layer count from SeperateInputOutput; AllInputsOk, InputProcessor and UpdateOKButton
    ''' skip the combo boxes entirely when it is 0.
    ''' </summary>
    Private iInputLayers As Integer
    ''' <summary>
    ''' Output layer count from SeperateInputOutput; AllInputsOk and InputProcessor skip the output
    ''' text boxes when it is 0.
    ''' </summary>
    Private iOutputLayers As Integer
    Private sHelpTopic As String
    Private sHelpFileName As String
    ''' <summary>
    ''' Text each input combo box showed last, by combo index; cboInputsHandler restores this text
    ''' when cboInputsMgr rejects a new selection or throws.
    ''' </summary>
    Private cLastLayerArray() As String
    ''' <summary>
    ''' Parameter collection passed to init; map name, config node, help topic, help file and title
    ''' are read from it by key.
    ''' </summary>
    Private dParams As dCollection
    ''' <summary>
    ''' Map name: init stores it exactly as it appears in the parameters, while initProgMgr stores
    ''' the result of ApConfigWork.GetXMLMapName; it is passed to the raster and vector location
    ''' lookups in FillStandardControls.
    ''' </summary>
    Private strMapName As String
    ''' <summary>
    ''' Map name converted by ApConfigWork.GetXMLMapName; init puts it in the TagName predicate of
    ''' strMapViewPath.
    ''' </summary>
    Private XMLMapName As String
    ''' <summary>
    ''' Name of the configuration node to work under: taken from the parameters, or from the program
    ''' manager when they have none, or "HydroConfig" when initProgMgr receives an empty name.
    ''' </summary>
    Private sLastLoadedConfig As String
    Private pUtils As ApUtilsGen
    ''' <summary>
    ''' XPath to the layer nodes of the current map view, built in init; cboInputsMgr searches it
    ''' for the configured layer matching the chosen alias or name.
    ''' </summary>
    Private strMapViewPath As String
    ''' <summary>
    ''' Title for message boxes; init falls back to "Select input layers" when the parameters give
    ''' none.
    ''' </summary>
    Private sTitle As String
    ''' <summary>
    ''' Result of the most recent LayerExistsInMap check; it keeps its value between calls, and
    ''' InputProcessor stops with 1 when it is still set after the output loop.
    ''' </summary>
    Private bNameDuplicated As Boolean

    ''' <summary>
    ''' Lighter setup than init: it wires the program manager and utilities, picks the config node
    ''' and converts the map name, and is the only place that sets the XPath separator K_S.
    ''' </summary>
    Public Sub initProgMgr(ByVal pProgMgrIn As ApProgworkMgr,
                           sConfig As String, Optional sMapName As String = "")
        pApProgMgr = pProgMgrIn
        pUtils = pApProgMgr.pUtils
        If sConfig = "" Then
            sConfig = "HydroConfig"
        End If
        sLastLoadedConfig = sConfig
        ' Unlike init, the map name is converted here before it is stored, so strMapName holds the
        ' XML form of the name after this call.
        strMapName = ApConfigWork.GetXMLMapName(sMapName)
        K_S = "/"

    End Sub

    ''' <summary>
    ''' Builds a new collection from cApLayersIn keyed by each layer's TagName; any exception, such
    ''' as two layers with the same TagName or a Nothing argument, ends the loop with no message and
    ''' leaves the collection partly filled.
    ''' </summary>
    Public Sub SetApLayersOrg(ByVal cApLayersIn As ApLayers)
        Try
            cLayersOrg = New ApLayers
            Dim oApLayer As ApLayer = Nothing
            For Each oApLayer In cApLayersIn.Values
                cLayersOrg.Add(oApLayer, oApLayer.TagName)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stores the layers, manager and parameters, works out map and config names, and builds
    ''' strMapViewPath. SeperateInputOutput then fills cInputLayers and cOutputLayers, which
    ''' FillStandardControls, AllInputsOk and InputProcessor all depend on. Errors are only logged,
    ''' so a failed init leaves the class partly set up.
    ''' </summary>
    Public Sub init(ByVal cLayersin As ApLayers,
                          dParamsIn As dCollection,
                            ByVal oHydroMgrIn As ApProgworkMgr)
        Dim sProc As String = "ApInputProcessor.init"
        Dim iStart As Long = Date.Now.Ticks
        Try
            cLayers = cLayersin
            pApProgMgr = oHydroMgrIn
            pUtils = pApProgMgr.pUtils
            dParams = dParamsIn
            strMapName = dParams.GetValueString(ApConfigWork.K_MapName, "")
            XMLMapName = ApConfigWork.GetXMLMapName(strMapName)
            sLastLoadedConfig = dParams.GetValueString(ApConfigWork.K_ConfigNodeName, "")
            If sLastLoadedConfig = "" Then
                ' With no config node in the parameters, the manager's current ConfigNodeName is
                ' used, so the XPath and the raster and vector location lookups follow whatever
                ' configuration the manager last loaded.
                sLastLoadedConfig = pApProgMgr.ConfigNodeName
            End If
            ' The resulting XPath has the form
            ' K_RootNodeName/<config>/K_MapViews/K_MapView[@TagName='<xml map
            ' name>']/K_LayersNode/K_LayerNode, so only layer nodes under the map view whose
            ' TagName equals the converted map name are searched.
            strMapViewPath = ApConfigWork.K_RootNodeName & K_S & sLastLoadedConfig & K_S &
                            ApConfigWork.K_MapViews & K_S &
                            ApConfigWork.K_MapView & "[@TagName='" & XMLMapName & "']" & K_S &
                            ApConfigWork.K_LayersNode & K_S &
                            ApConfigWork.K_LayerNode
            bLoading = True
            ' With an empty layer set SeperateInputOutput is skipped, and cInputLayers and
            ' cOutputLayers keep whatever they held before, Nothing on a fresh instance;
            ' FillStandardControls then fails on their Count inside its Try and shows the error.
            If cLayers.Count > 0 Then
                SeperateInputOutput()
            End If
            sHelpTopic = dParams.GetValueString(ApConfigWork.K_HelpTopic, "")
            sHelpFileName = dParams.GetValueString(ApConfigWork.K_HelpFileName, "")
            sTitle = dParams.GetValueString(ApConfigWork.K_Title, "")
            ' IIf evaluates both arguments before choosing, which costs nothing here because both
            ' are plain strings.
            sTitle = IIf(sTitle = "",
                         "Select input layers",
                         sTitle)
            bLoading = False
            Return
        Catch ex As Exception
            write2Log("init,-101 " & ex.Message, False, iStart)
        Finally
            ' Bit 1 of ProgDebugLevel turns on the timing log, which is written from the Finally
            ' block so it also runs when the method returns early or throws.
            If (ProgDebugLevel And 1) = 1 Then write2Log(sProc, False, iStart)
        End Try
    End Sub

    ''' <summary>
    ''' Binds the layer sets to the form: input layer i goes to combo box CboInputs(i) and output
    ''' layer i to text box TxtOutputs(i), in collection order. Each control is tagged with its
    ''' ApLayer, which later handlers and InputProcessor read back. MakeControlArray has to have
    ''' filled both lists first, or the index lookups throw and the outer handler shows the message.
    ''' </summary>
    Public Sub FillStandardControls(oForm As ApForm,
                                    Optional useDesc As Boolean = False)
        'step 1. Handle input layers
        Dim sProc As String = "FillStandardControls"
        Dim iStart As Long = Date.Now.Ticks
        Dim i As Integer = 0
        Dim oLayer As ApLayer
        Dim cbo As ComboBox = Nothing
        Dim txt As TextBox
        Dim ctl As Control
        Dim oStdLayer As ApLayer
        Try
            If cInputLayers.Count > 0 Then
                ' ReDim gives the array an upper bound equal to the count, so it has one slot more
                ' than there are combo boxes; it is sized again after both loops.
                ReDim cLastLayerArray(cInputLayers.Count)
                For Each oLayer In cInputLayers.Values
                    cbo = oForm.CboInputs(i)
                    cbo.Visible = True
                    cbo.Items.Clear()
                    ' SetCboInputs lists the candidate aliases and preselects the current one, so
                    ' the combo already shows a value before the handler is attached and no change
                    ' event fires for the initial fill.
                    SetCboInputs(cbo,
                                 oLayer,
                                  oForm)
                    ' Handlers are added on every call, so running this twice on the same form
                    ' attaches cboInputsHandler twice unless RemoveEventHandlers runs in between.
                    AddHandler cbo.SelectedIndexChanged,
                                    AddressOf cboInputsHandler
                    cbo.Tag = oLayer
                    i = i + 1
                Next
                ' Uses the form of the last combo filled; the OK button is enabled only when every
                ' input combo now shows text.
                UpdateOKButton(cbo.FindForm)
            End If
            'step 2. Handle Output 
            'fill in default names
            'if more than one output need to change that
            i = 0
            If cOutputLayers.Count > 0 Then
                For Each oLayer In cOutputLayers.Values
                    ' Raster outputs get the configured raster location and vector outputs the
                    ' vector location; both use the XML form of the map name as TargetDataset, so
                    ' output datasets are grouped per map.
                    If oLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                        oLayer.TargetLocation = pApProgMgr.GetRasterLocation(sLastLoadedConfig, strMapName)
                        oLayer.TargetDataset = ApConfigWork.GetXMLMapName(dParams.GetValueString(ApConfigWork.K_MapName, ""))
                    Else
                        oLayer.TargetLocation = pApProgMgr.GetVectorLocation(sLastLoadedConfig, strMapName)
                        oLayer.TargetDataset = ApConfigWork.GetXMLMapName(dParams.GetValueString(ApConfigWork.K_MapName, ""))
                    End If
                    ' The default output name is the layer's configured Name; InputProcessor later
                    ' reads the possibly edited text back into the layer.
                    txt = oForm.TxtOutputs(i)
                    txt.Visible = True
                    txt.Text = oLayer.Name
                    txt.Tag = oLayer
                    If oLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                        ' A raster target that is itself a file geodatabase is shown as is;
                        ' otherwise the tooltip is the location joined with the map-named dataset
                        ' folder. For example, a location ending in "out.gdb" keeps only that
                        ' path, while a location "C:\rasters" with dataset "Map1" shows the Map1
                        ' folder under it.
                        s = GetPathNameWithoutBackSlash(oLayer.TargetLocation)
                        If s.ToLower.EndsWith(".gdb") Then
                            s = oLayer.TargetLocation
                        Else
                            s = GetPathNameWithBackSlash(GetPathNameWithBackSlash(oLayer.TargetLocation) & oLayer.TargetDataset)
                        End If
                    Else
                        s = GetPathNameWithBackSlash(GetPathNameWithBackSlash(oLayer.TargetLocation) &
                                                                       oLayer.TargetDataset)
                    End If
                    oForm.pToolTip.SetToolTip(txt, s)
                    ' Text edits go to the Sub overload of VerifyRasterName, which checks only
                    ' raster layers and leaves other outputs alone while typing.
                    AddHandler txt.TextChanged, AddressOf VerifyRasterName
                    i = i + 1
                Next
            End If
            ' Records the preselected text of each combo as the baseline that cboInputsHandler
            ' restores to; a missing combo at an index is logged and its slot stays empty.
            ReDim cLastLayerArray(cInputLayers.Count)
            For i = 0 To cInputLayers.Count - 1
                Try
                    s = oForm.CboInputs.Item(i).Text & ""
                    cLastLayerArray(i) = s
                Catch ex As Exception
                    write2Log("FillStandardControls,-161 " & ex.ToString)
                End Try
            Next
            ' Optional relabelling: each label is found from the numeric suffix of its control's
            ' name, so "cboApInput3" (prefix length 10) gives "3" and the label "LBLAPINPUT3"
            ' receives that layer's Desc; any failure, such as a missing label, abandons the rest
            ' of the relabelling silently.
            If useDesc Then
                Dim iLen1 As Integer = Len("CBOAPINPUT")
                Dim iLen2 As Integer = Len("TXTAPOUTPUT")
                Try
                    If cInputLayers.Count > 0 Then
                        For Each ctl In oForm.CboInputs
                            cbo = ctl
                            oStdLayer = cbo.Tag
                            i = ctl.Name.Substring(iLen1, Len(ctl.Name) - iLen1)
                            CType(GetControlByName(oForm, "LBLAPINPUT" & i),
                                  Label).Text = oStdLayer.Desc
                        Next
                    End If
                    If cOutputLayers.Count > 0 Then
                        For Each ctl In oForm.TxtOutputs
                            txt = ctl
                            oStdLayer = txt.Tag
                            i = ctl.Name.Substring(iLen2, Len(ctl.Name) - iLen2)
                            CType(GetControlByName(oForm, "LBLAPOUTPUT" & i),
                                Label).Text = oStdLayer.Desc
                        Next
                    End If
                Catch ex As Exception
                End Try
            End If

            Return
        Catch ex As Exception
            ShowMsg("FillStandardControls,-197 " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        Finally
            If (ProgDebugLevel And 1) = 1 Then write2Log(sProc, False, iStart)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches cboInputsHandler from each combo box before the form goes away; a combo box without
    ''' the handler attached raises nothing, and any other failure is ignored per control.
    ''' </summary>
    Public Sub RemoveEventHandlers(ByVal oForm As ApForm)
        Dim iStart As Long = Date.Now.Ticks
        Try
            If oForm.CboInputs IsNot Nothing Then
                For Each ctl As Control In oForm.CboInputs
                    Dim l1 As ComboBox = CType(ctl, ComboBox)
                    Try
                        RemoveHandler l1.SelectedIndexChanged,
                            AddressOf cboInputsHandler
                    Catch ex As Exception
                    End Try
                Next
            End If
            If oForm.TxtOutputs IsNot Nothing Then
                For Each txt As TextBox In oForm.TxtOutputs
                Next
            End If
        Catch ex As Exception
            write2Log("RemoveEventHandlers,-242" & ex.Message, False, iStart)
        End Try
    End Sub

    ''' <summary>
    ''' Splits cLayers by ForInput into the input and output collections and counts each, while
    ''' tracking the longest trimmed description and alias for the width fields. For example,
    ''' descriptions "Streams" (7) and "Catchment polygons" (18) leave sMaxLabel as the latter and
    ''' iLabelWidth at least 18. A duplicate TagName makes Add throw; the error is shown and the
    ''' counts cover only the layers before it.
    ''' </summary>
    Private Sub SeperateInputOutput()
        Dim iMaxL As Integer = 0
        Dim iMaxI As Integer = 0
        Dim iLen As Integer
        Try
            iInputLayers = 0
            iOutputLayers = 0
            s = pApProgMgr.GetProgramParam(ApConfigWork.K_DefaultNodeName,
                                               "Char2Pixel",
                                               "")
            cInputLayers = New ApLayers
            cOutputLayers = New ApLayers
            For Each oApLayer In cLayers.Values
                ' The first layer seeds both maxima so they are non-empty even when all lengths
                ' are 0; the length comparisons that follow start from 0, so any longer text
                ' replaces the seed.
                If sMaxInput = "" Then
                    sMaxInput = oApLayer.AliasName
                End If
                If sMaxLabel = "" Then
                    sMaxLabel = oApLayer.Desc
                End If
                If oApLayer.ForInput Then
                    cInputLayers.Add(oApLayer, oApLayer.TagName)
                    iInputLayers = iInputLayers + 1
                Else
                    cOutputLayers.Add(oApLayer, oApLayer.TagName)
                    iOutputLayers = iOutputLayers + 1
                End If
                iLen = Len(Trim(oApLayer.Desc))
                If iLen > iMaxL Then
                    iMaxL = iLen
                    sMaxLabel = oApLayer.Desc
                End If
                ' When a layer offers candidate layers, only the candidates' aliases count toward
                ' the input width, because those are what the combo box lists; the layer's own
                ' alias is used only when it has no candidates.
                If oApLayer.CandidateLayers Is Nothing OrElse oApLayer.CandidateLayers.Count = 0 Then
                    iLen = Len(Trim(oApLayer.AliasName))
                    If iLen > iMaxI Then
                        iMaxI = iLen
                        sMaxInput = oApLayer.AliasName
                    End If
                Else
                    Dim oSubLayer As ApLayer
                    For Each oSubLayer In oApLayer.CandidateLayers.Values
                        s = oSubLayer.AliasName
                        iLen = Len(Trim(s))
                        If iLen > iMaxI Then
                            iMaxI = iLen
                            sMaxInput = s
                        End If
                    Next
                End If
            Next
            iLen = sMaxLabel.Length
            ' The label width never shrinks below a value set earlier, while iInputWidth is
            ' overwritten with this run's longest alias.
            iLabelWidth = IIf(iLen > iLabelWidth, iLen, iLabelWidth)
            iLen = iMaxI
            iInputWidth = iLen
        Catch ex As Exception
            ShowMsg("SeperateInputOutput,-276 " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether the name typed in output box iIndex clashes with a map layer of that name
    ''' that lives outside the target. A same-named layer is accepted only when its path contains
    ''' the target location and the folder between that location and the layer name has the same
    ''' base name as TargetDataset. For example, with target "C:\OUT.GDB\" and a layer path
    ''' "C:\OUT.GDB\MAP1\STREAMS" for name "Streams", the remainder "MAP1\STREAMS" (12) is cut by
    ''' 7+1 to "MAP1" and compared with TargetDataset. A clash shows a message and sets
    ''' bNameDuplicated.
    ''' </summary>
    Public Function LayerExistsInMap(iIndex As Integer,
                                     ByVal oForm As Object) As Boolean
        Dim pMapLayer As ESRI.ArcGIS.Carto.ILayer
        Dim sFullPathName As String
        Dim sLayerName As String
        Dim strTargetProduceLoc As String
        Dim oApLayer As ApLayer
        Dim pTextBox As TextBox
        Dim bOK As Boolean
        Dim sParentName As String
        pTextBox = oForm.txtOutputs.Item(iIndex)
        If TypeOf pTextBox Is TextBox Then
            sLayerName = pTextBox.Text
            ' For a hidden text box no check is made and the value left by the previous check is
            ' returned.
            If pTextBox.Visible Then
                oApLayer = pTextBox.Tag
                pMapLayer = pUtils.GetpLayerByName(pApProgMgr.pMap,
                                                   sLayerName, False)
                ' The target location is upper-cased, like the map layer path, so the containment
                ' test ignores case.
                strTargetProduceLoc = UCase(GetPathNameWithBackSlash(GetPathNameWithBackSlash(oApLayer.TargetLocation)))
                bOK = False
                If pMapLayer IsNot Nothing Then
                    sFullPathName = UCase(pUtils.GetLayerPath(pMapLayer))
                    If InStr(sFullPathName,
                             strTargetProduceLoc) > 0 Then
                        'maybe its ok,stil might need to investigate feature dataset
                        sParentName = Right(sFullPathName, Len(sFullPathName) -
                                             Len(strTargetProduceLoc))
                        ' A path remainder no longer than the name has no parent folder to
                        ' compare, so bOK stays False and the same-named layer counts as a clash.
                        If sParentName.Length > sLayerName.Length Then
                            sParentName = Left(sParentName,
                                                 Len(sParentName) - Len(sLayerName) - 1)
                            If pApProgMgr.pUtilsSup.HasSameBaseName(sParentName, oApLayer.TargetDataset) Then
                                bOK = True
                            End If
                        End If
                    End If
                    If Not bOK Then
                        MsgBox("Name: " & sLayerName & " is already used in map: " & pApProgMgr.pMap.Name & vbCrLf &
                          "This layer's fullpath name is:  " & sFullPathName & vbCrLf &
                          "Current target output location is: " & strTargetProduceLoc & vbCrLf &
                          "Please select a different output name.")
                        bNameDuplicated = True
                    Else
                        bNameDuplicated = False
                    End If
                Else
                    bNameDuplicated = False
                End If
            End If
        End If
        Return bNameDuplicated
    End Function


    ''' <summary>
    ''' Shared so it can be called without an instance; names over RasterNameMaxLength characters or
    ''' with any space fail, so "dem 1" and a 14-character name both return False.
    ''' </summary>
    Public Shared Function RasterNameOK(ByVal sName As String) As Boolean
        Dim bOK As Boolean = True
        If Len(sName) > RasterNameMaxLength Then
            bOK = False
        ElseIf InStr(sName, " ") > 0 Then
            bOK = False
        End If
        Return bOK
    End Function
    ''' <summary>
    ''' Returns True for non-raster layers and for names that pass RasterNameOK. Otherwise it warns
    ''' and repairs the text by cutting the trimmed text to 13 characters and removing spaces, so "
    ''' my raster name " becomes "my raster nam" and then "myrasternam". With On Error Resume Next,
    ''' a missing or non-ApLayer tag does not stop it.
    ''' </summary>
    Public Function VerifyRasterName(ByVal oTextBox As TextBox) As Boolean
        On Error Resume Next
        Dim sTemp As String = oTextBox.Tag
        Dim oLayer As ApLayer
        Dim sNewtext As String = Trim(oTextBox.Text)
        oLayer = oTextBox.Tag
        VerifyRasterName = True
        If oLayer IsNot Nothing Then
            If oLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                VerifyRasterName = RasterNameOK(oTextBox.Text)
                If Not VerifyRasterName Then
                    MsgBox("Raster output file name cannot be > " & RasterNameMaxLength &
                        vbCrLf & "or contain spaces.")
                    ' Each Text assignment raises TextChanged again, so the Sub overload re-runs
                    ' this check on the intermediate text before the final repaired value is set.
                    oTextBox.Text = Left(sNewtext, RasterNameMaxLength)
                    oTextBox.Text = pApProgMgr.pUtilsSup.StringReplaceChars(oTextBox.Text,
                                                                            " ", "")
                    oTextBox.SelectAll()
                End If
            End If
        End If
        ' Reports the layer's TagName and Name in the status area on every call; with On Error
        ' Resume Next a box without an ApLayer tag just skips this line.
        pApProgMgr.SetMsg("TagName=" & CType(oTextBox.Tag, ApLayer).TagName &
                                 ", name=" & CType(oTextBox.Tag, ApLayer).Name)
    End Function

    ''' <summary>
    ''' Checks an output name against a fixed list of forbidden characters, which includes space,
    ''' hyphen, slash, quotes, comma and brackets, so "out-1" is rejected. On failure it warns and
    ''' removes the listed characters with StringReplaceCharsIndiv, then selects the text so the
    ''' user can retype.
    ''' </summary>
    Public Function VerifyOutputName(ByVal oTextBox As TextBox) As Boolean
        On Error Resume Next
        Dim oLayer As ApLayer = oTextBox.Tag
        Dim sNewtext As String = Trim(oTextBox.Text)
        Dim sTemp As String
        VerifyOutputName = True
        If oLayer IsNot Nothing Then
            sTemp = "!~#$%^&*()-+= `/?><,';:"""
            VerifyOutputName = pUtils.pUtilsSup.FileNameOk(oTextBox.Text, sTemp)
            If Not VerifyOutputName Then
                MsgBox("Output name contains one of the following invalid chars: " &
                       sTemp)
                oTextBox.Text = pUtils.pUtilsSup.StringReplaceCharsIndiv(oTextBox.Text, sTemp, "")
                oTextBox.SelectAll()
            End If
        End If
    End Function

    ''' <summary>
    ''' Finds the first blank input combo, or failing that the first blank output text box, and
    ''' reports it by TagName through strMsg and the status bar with a beep. Controls are late
    ''' bound, so the form only needs CboInputs and txtOutputs lists whose items have Text and Tag.
    ''' </summary>
    Private Function AllInputsOk(ByRef strMsg As String,
                                 ByVal oForm As Object) As Boolean
        Dim bOK As Boolean = True
        Dim oControl As Object
        Dim oLayer As ApLayer
        If iInputLayers > 0 Then
            For Each oControl In oForm.CboInputs
                If Trim(oControl.Text) = "" Then
                    'there is a input layer that was not set
                    oLayer = oControl.Tag
                    strMsg = "InputLayer: " & oLayer.TagName & " is not set."
                    bOK = False
                    Exit For
                End If
            Next
        End If
        If bOK Then
            If iOutputLayers > 0 Then
                For Each oControl In oForm.txtOutputs
                    If Trim(oControl.Text) = "" Then
                        'there is a output layer that was not set
                        oLayer = oControl.Tag
                        strMsg = "OutputLayer: " & oLayer.TagName & " is not set."
                        bOK = False
                        Exit For
                    End If
                Next
            End If
        End If
        If Not bOK Then
            pApProgMgr.SetMsg(strMsg)
            Beep()
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' True when there is no list, no output layers, or every visible box passes VerifyOutputName;
    ''' checking stops at the first bad name, and that box has already been repaired and selected by
    ''' VerifyOutputName.
    ''' </summary>
    Public Function OutputNamesOK(ByVal txtOutputs As List(Of TextBox)) As Boolean
        Dim bOK As Boolean = True
        If txtOutputs IsNot Nothing Then
            If cOutputLayers.Count > 0 Then
                Dim txt1 As TextBox
                For Each txt1 In txtOutputs
                    If txt1.Visible Then
                        bOK = VerifyOutputName(txt1)
                        If Not bOK Then
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Runs when the user confirms the form. It rejects output names that clash in the map or in
    ''' another feature dataset and makes sure every control is filled. It then copies each chosen
    ''' candidate into its input layer and merges the original parameters, prepares each output
    ''' dataset according to CanCreate, and saves or removes each layer's XML node. Returns 0 to
    ''' proceed, 1 on validation stops, 5 for raster name or workspace problems or a declined
    ''' overwrite, 6 when an overwrite prompt is cancelled, -10 when an output must not already
    ''' exist, and 10 on an unexpected exception.
    ''' </summary>
    Public Function InputProcessor(ByRef oForm As ApForm) As Integer
        Dim sProc As String = "InputProcessor"
        Dim iStart As Long = Date.Now.Ticks
        Dim input As ApLayer
        Dim input0 As ApLayer
        Dim oControl As Object
        Dim iReturn As Integer = 0
        Dim pInputWk As IWorkspace
        Dim cbo As ComboBox
        Dim lResult As Integer
        Dim strMsg As String = ""
        Dim pWk1 As IWorkspace
        Dim i As Integer
        Dim txt As TextBox
        Dim labelNode As Xml.XmlNode
        Dim pNode As Xml.XmlNode
        Dim sFeatureDataset As String
        Dim pDataset As IDataset
        Dim iTemp As Integer
        Dim cTemp As dCollection
        'process input
        'run checks

        'update xml nodes
        'no signal saying it is ok
        'we need to 
        'check output layers, 
        'check all inputs are provided.
        'if there are candidatefielddef, we need identity fields
        'then the fields
        Try
            ' The schema workspace supplies the reference field definitions that AllFieldsOk
            ' compares against.
            pInputWk = pApProgMgr.GetSchemaWorkspace(sLastLoadedConfig)
            If cOutputLayers.Count > 0 Then
                For i = 0 To oForm.TxtOutputs.Count - 1
                    txt = oForm.TxtOutputs(i)
                    If txt.Visible Then
                        ' The clash check result goes into the class field bOK, which
                        ' OutputShapefileMgr later reuses.
                        bOK = LayerExistsInMap(i, oForm)
                        If bOK Then
                            iReturn = 1
                            Return iReturn
                        End If
                    End If
                    ' The typed text becomes the output layer's Name even for hidden boxes, before
                    ' any other check, so a later stop still leaves the edited names on the
                    ' layers.
                    input0 = txt.Tag
                    input0.Name = txt.Text
                    If input0.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                        pWk1 = pUtils.OpenVectorWorkSpace(input0.TargetLocation,
                                                          pApProgMgr.pApp.hWnd)
                        ' In geodatabases a feature class name must be unique across feature
                        ' datasets, so the search uses "*" for every dataset; if "Streams" is
                        ' found under "Map2" while TargetDataset is "Map1", the user is told and
                        ' processing stops with 1.
                        If pWk1.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                            'check existence
                            pDataset = pUtils.GetDatasetByName(0,
                                                        input0.TargetLocation,
                                                        "*",
                                                        input0.Name,
                                                        esriDatasetType.esriDTFeatureClass,
                                                        pWk1)
                            If pDataset IsNot Nothing Then
                                sFeatureDataset = pUtils.GetFeatureDatasetName(pDataset)
                                If Not pApProgMgr.pUtilsSup.HasSameBaseName(UCase(Trim(sFeatureDataset)),
                                                                            UCase(Trim(input0.TargetDataset))) Then
                                    MsgBox("Name: " & input0.Name & " is already used in feature dataset: " & sFeatureDataset & vbCrLf &
                                           "Current target feature dataset is: " & input0.TargetDataset & vbCrLf &
                                           "Please select a different output name.",
                                           MsgBoxStyle.OkOnly, "Target Workspace: " & pUtils.GetWorkspacePath(pWk1, Nothing, ""))
                                    iReturn = 1
                                    Return iReturn
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            ' The flag keeps its value from earlier LayerExistsInMap calls, so a clash recorded
            ' there also stops processing at this point.
            If bNameDuplicated Then
                iReturn = 1
                Return iReturn
            End If

            'step 0. Check to see if all needed input / indirect input are provided
            If Not AllInputsOk(strMsg, oForm) Then
                MsgBox(strMsg, MsgBoxStyle.OkOnly, sTitle)
                iReturn = 1
                Return iReturn
            End If
            'step1. Handle input layers
            If iInputLayers > 0 Then
                ' Each combo's tag is the configured input layer; the selected candidate is looked
                ' up by alias because the combo lists candidate aliases. If no candidate matches
                ' the text, input0 is Nothing and the following Name access lands in the outer
                ' handler, returning 10.
                For Each oControl In oForm.CboInputs
                    cbo = oControl
                    input = cbo.Tag
                    If input Is Nothing Then
                        'something bad
                        'don't think we can get here if running in release version
                        iReturn = 1
                        Return iReturn
                    ElseIf input.CandidateLayers Is Nothing Then
                        iReturn = 1
                        Return iReturn
                    Else
                        input0 = input.CandidateLayers.GetApLayerByAliasName(oControl.Text)
                    End If
                    ' K_Null marks the "no layer" choice; for a real choice, fields are checked
                    ' only for table-backed and feature-layer inputs, while raster, graphics, TIN,
                    ' terrain, image server and mosaic inputs skip the check.
                    If input0.Name <> ApConfigWork.K_Null Then
                        'self contained (tiffs, grids...)
                        'temporarily put fields here; don't know where else to put
                        'a.Fields from cLayer (catalog) also.
                        'what about fields.hasMappedFieldDefs???
                        'during the whole process every field is considered static.
                        'Do this for everything
                        'This check is only necessary if date is not standard (shape,oid perimeter(rasters),area....)
                        If input.LayerType <> ApLayer.ApLayerType.RasterLayer AndAlso
                            input.LayerType <> ApLayer.ApLayerType.GraphicsLayer AndAlso
                            input.LayerType <> ApLayer.ApLayerType.TinLayer AndAlso
                            input.LayerType <> ApLayer.ApLayerType.TerrainLayer AndAlso
                            input.LayerType <> ApLayer.ApLayerType.ImageServerLayer AndAlso
                            input.LayerType <> ApLayer.ApLayerType.MosaicLayer Then
                            If input0.pTable IsNot Nothing Then
                                'now can all the fields be detected??
                                lResult = pUtils.AllFieldsOk(pApProgMgr.pApp,
                                                             input0,
                                                             input.Fields,
                                                             pInputWk,
                                                             sErrMsg)
                            ElseIf input0.pLayer IsNot Nothing AndAlso TypeOf (input0.pLayer) Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                                'now can all the fields be detected??
                                lResult = pUtils.AllFieldsOk(pApProgMgr.pApp,
                                                             input0,
                                                             input.Fields,
                                                             pInputWk,
                                                             sErrMsg)
                            Else
                                lResult = 0
                            End If
                            ' Any non-zero result from AllFieldsOk stops processing with its
                            ' message in sErrMsg and return code 1.
                            If lResult <> 0 Then
                                'something drastically wrong as the input layer already showed up in the map
                                MsgBox(sErrMsg)
                                iReturn = 1
                                Return iReturn
                            End If
                            input.pLayer = input0.pLayer
                            input.pTable = input0.pTable
                        End If
                    Else
                        input.pLayer = input0.pLayer
                        input.pTable = input0.pTable
                    End If
                    'update oApLayer based on which is clicked and what is clicked
                    input.TargetLocation = input0.TargetLocation
                    input.TargetDataset = input0.TargetDataset
                    input.Name = input0.Name
                    If input0.pLayer IsNot Nothing Then
                        input.pLayer = input0.pLayer
                        'the file name of the source (.gdb/.shp/.../RasterFilename
                        input.AliasName = input0.pLayer.Name
                        If input.Name = "" Then
                            input.Name = input0.pLayer.Name
                        End If
                    ElseIf input0.pTable IsNot Nothing Then
                        input.pTable = input0.pTable
                        input.AliasName = input0.Name
                    Else
                        input.AliasName = input0.Name
                    End If
                    Try
                        ' Merges extra parameters from the original copy of this layer. An empty
                        ' parameter string is replaced by the original one and parsed. Otherwise
                        ' each original key is added to the parsed collection and appended to the
                        ' string only when "key" followed by KeyValueSep is not already present.
                        ' With separators ';' and '=', "a=1" merged with original "a=2;b=3"
                        ' becomes "a=1;b=3". A failure on one key is ignored and the next key is
                        ' tried.
                        input0 = cLayersOrg.GetApLayerByTagName(input.TagName)
                        If input0 IsNot Nothing Then
                            If input.AdditionalParams = "" Then
                                input.AdditionalParams = input0.AdditionalParams
                                input.GetAdditionalParams(input.AdditionalParams, ";", "=", True)
                            Else
                                cTemp = input0.GetAdditionalParams("", ";", "=", False)
                                If cTemp IsNot Nothing Then
                                    Dim sKey As String
                                    Dim sValue As String
                                    For Each sKey In cTemp.ReturnKeys
                                        sValue = cTemp.GetValueString(sKey, "")
                                        Try
                                            If input.GetAdditionalParams("", ";", "=", False) IsNot Nothing Then
                                                input.GetAdditionalParams("", ";", "=", False).Add(sValue, sKey)
                                            Else
                                                input.GetAdditionalParams(input.AdditionalParams, ";", "=", True).Add(sValue, sKey)
                                            End If
                                            If Not input.AdditionalParams.Contains(sKey & input.KeyValueSep) Then
                                                input.AdditionalParams = input.AdditionalParams &
                                                                   input.ParamSep & sKey &
                                                                   input.KeyValueSep & sValue
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            End If
                            ' Field parameters are merged the same way, field by field: an
                            ' original field with parameters that the layer lacks is added as a
                            ' whole, a field with no parameters takes the original string, and
                            ' otherwise only missing keys are appended. Fields without parameters
                            ' in the original are left alone.
                            If input0.Fields IsNot Nothing Then
                                Dim fd As ApField
                                For Each fd In input0.Fields.Values
                                    'SetAddparameters
                                    'all indirect layer still have other info in xmlnode
                                    'the output layer alonee has the transformed identity information
                                    'so we do this then we can check does not have to
                                    'be done for output, either if they are geo-spatially
                                    'related (like watershed cdl or watershed NLCD)
                                    'add a function to addtional parameters so we can check if
                                    'all identity fields are present, are correct.

                                    Try
                                        If fd.AdditionalParams <> "" Then
                                            Dim fdInput As ApField = input.Fields.GetApFieldByName(fd.Name)
                                            If fdInput Is Nothing Then
                                                input.Fields.Add(fd, fd.Name)
                                            ElseIf fdInput.AdditionalParams = "" Then
                                                fdInput.AdditionalParams = fd.AdditionalParams
                                                fdInput.GetAdditionalParams(fd.AdditionalParams, ";", "=", True)
                                            Else
                                                cTemp = fd.GetAdditionalParams("", ";", "=", False)
                                                If cTemp IsNot Nothing Then
                                                    Dim sKey As String
                                                    Dim sValue As String

                                                    For Each sKey In cTemp.ReturnKeys
                                                        sValue = cTemp.GetValueString(sKey, "")
                                                        If fdInput.GetAdditionalParams("", ";", "=", False) IsNot Nothing Then
                                                            fdInput.GetAdditionalParams("", ";", "=", False).Add(sValue, sKey)
                                                        Else
                                                            fdInput.GetAdditionalParams(fdInput.AdditionalParams, ";", "=", True).Add(sValue, sKey)
                                                        End If
                                                        If Not fdInput.AdditionalParams.Contains(sKey & input.KeyValueSep) Then
                                                            fdInput.AdditionalParams = fdInput.AdditionalParams & fdInput.ParamSep & sKey & fdInput.KeyValueSep & sValue
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Next
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    'step 2. save changes into the database
                    'do not need this for every layer, but fine for now.
                    If input.Name <> ApConfigWork.K_Null Then
                        input.UpdateNode()
                    Else
                        'no need for this input
                        labelNode = input.AsXmlNode(pApProgMgr.XMLMgr.XMLDoc)
                        If labelNode IsNot Nothing Then
                            pNode = labelNode.ParentNode
                            If pNode IsNot Nothing Then
                                pNode.RemoveChild(labelNode)
                            End If
                        End If
                    End If
                Next
                ' Drops candidate layer and table references and the candidate list itself once
                ' all inputs are processed. A second run of the input step on the same layers then
                ' returns 1 at the CandidateLayers check, and cboInputsMgr can no longer resolve a
                ' selection.
                For Each oControl In oForm.CboInputs
                    cbo = oControl
                    input = cbo.Tag
                    If input IsNot Nothing AndAlso input.CandidateLayers IsNot Nothing Then
                        For Each input1 As ApLayer In input.CandidateLayers.Values
                            input1.pLayer = Nothing
                            input1.pTable = Nothing
                        Next
                    End If
                    input.CandidateLayers = Nothing
                Next
            End If

            'step 3. Handle Output 
            If iOutputLayers > 0 Then
                'this is fairly complicated
                '3.a fill in default names
                '3.b fill in default target locations
                '3.c check raster names
                '3.d check existence 
                '3.e if all geborn layers say ok; create others if any
                '3.f all other stuff
                Dim sRasterName As String
                Dim sName1 As String = ""
                Dim sTargetDataset1 As String = ""
                ' An output text of the form "dataset\name" or "dataset/name" redirects the output
                ' into that dataset, so "Map2\Streams" sets TargetDataset "Map2" and Name
                ' "Streams"; any other text is used as both Name and AliasName.
                For Each oControl In oForm.TxtOutputs
                    txt = oControl
                    input = txt.Tag
                    If HasAlternateTargetDataset(oControl.Text,
                                                 sName1,
                                                 sTargetDataset1) Then
                        input.Name = sName1
                        input.AliasName = sName1
                        input.TargetDataset = sTargetDataset1
                    Else
                        input.Name = oControl.Text
                        input.AliasName = oControl.Text
                    End If
                    If input.LayerType = ApLayer.ApLayerType.RasterLayer Then
                        '3.c raster only
                        If Not RasterNameOK(input.Name) Then
                            MsgBox("Invalid rastername: " & input.Name)
                            iReturn = 5
                            Return iReturn
                        End If
                        ' With no TargetLocation, the folder creation and existence checks are
                        ' skipped for this raster.
                        If input.TargetLocation = "" Then
                            'it exists (create as temp)
                        Else
                            sRasterName = input.AliasName
                            sRasterName = IIf(sRasterName = "",
                                              input.Name,
                                              sRasterName)
                            ' The directory is TargetLocation, a separator and then TargetDataset.
                            ' A return of 0 from MakeSureDirectoryPathExists is treated as failure
                            ' and returns 5.
                            If ApConfigWork.MakeSureDirectoryPathExists(GetPathNameWithBackSlash(GetPathNameWithBackSlash(input.TargetLocation) & input.TargetDataset)) = 0 Then
                                MsgBox("WorkSpace: " & input.TargetLocation & " does not exist.")
                                iReturn = 5
                                Return iReturn
                            End If
                            '3.d check existence
                            pDataset = pUtils.GetDatasetByName(0,
                                                               input.TargetLocation,
                                                               input.TargetDataset,
                                                               input.Name,
                                                               esriDatasetType.esriDTRasterDataset,
                                                               Nothing)
                            ' Every create-or-append and create-and-clear mode accepts an existing
                            ' raster as is. E_CanNotCreate rejects an existing one with 5 and
                            ' E_CannotExist with -10. E_CreatedByBIF asks the user: Yes removes
                            ' any map layer using the dataset and deletes the dataset, No returns
                            ' 5 and Cancel returns 6.
                            Select Case input.CanCreate
                                Case ApLayer.ApLayerCreation.E_CanCreateOrAppend
                                    'good to go
                                Case ApLayer.ApLayerCreation.E_CanCreateAndClear
                                    'good to go
                                Case ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent
                                    'good to go
                                Case ApLayer.ApLayerCreation.E_CanCreateAndClearSilent
                                    'good to go
                                Case ApLayer.ApLayerCreation.E_CanCreateOrAppendVerbose
                                    'good to go
                                Case ApLayer.ApLayerCreation.E_CanCreateAndClearVerbose
                                    'good to go
                                Case ApLayer.ApLayerCreation.E_CanCreateOrAppendVerboseNC
                                    'good to go
                                Case ApLayer.ApLayerCreation.E_CanCreateAndClearVerboseNC
                                    'good to go
                                Case ApLayer.ApLayerCreation.E_CanNotCreate
                                    If Not pDataset Is Nothing Then
                                        MsgBox(pDataset.Name & " already exists for Layer " &
                                              input.TagName & " (" & sRasterName & ")." & vbCrLf & " Please remove the dataset before continuing.",
                                              , sTitle)
                                        iReturn = 5
                                        Return iReturn
                                    End If
                                Case ApLayer.ApLayerCreation.E_CreatedByBIF
                                    If Not pDataset Is Nothing Then
                                        Dim Layer1 As ESRI.ArcGIS.Carto.ILayer = pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, pDataset.Name, "")
                                        Dim lAssign As MsgBoxResult
                                        If Layer1 Is Nothing Then
                                            lAssign = MsgBox(pDataset.Name & " already exists for Layer " &
                                                        input.TagName & "(" & input.AliasName &
                                                        ")." & vbCrLf & " Would you like to overwrite the dataset ?",
                                                        MsgBoxStyle.YesNoCancel,
                                                        sTitle)
                                        Else
                                            lAssign = MsgBox(pDataset.Name & " already exists for Layer " &
                                                        Layer1.Name & "(" & input.AliasName &
                                                        ")." & vbCrLf & " Would you like to overwrite the dataset ?",
                                                        MsgBoxStyle.YesNoCancel,
                                                        sTitle)
                                        End If
                                        If lAssign = MsgBoxResult.Yes Then
                                            'do what is to be done
                                            If Layer1 IsNot Nothing Then
                                                ' The map layer is removed and its COM reference
                                                ' released before the delete, since a dataset still
                                                ' shown in the map may refuse deletion.
                                                pApProgMgr.pMap.DeleteLayer(Layer1)
                                            End If
                                            input.CandidateLayers = Nothing
                                            If Layer1 IsNot Nothing Then
                                                Marshal.ReleaseComObject(Layer1)
                                                Layer1 = Nothing
                                            End If
                                            If input.pLayer IsNot Nothing Then
                                                Marshal.ReleaseComObject(input.pLayer)
                                                input.pLayer = Nothing
                                            End If
                                            If pDataset.CanDelete Then
                                                pDataset.Delete()
                                            Else
                                                MsgBox("Cannot delete layer: " & pDataset.Name & vbCrLf &
                                                       "Please exit, use ArcCatalog to delete the dataset, or select a different Name.", , sTitle)
                                                iReturn = 5
                                                Return iReturn
                                            End If
                                        ElseIf lAssign = MsgBoxResult.No Then
                                            iReturn = 5
                                            Return iReturn
                                        Else
                                            iReturn = 6
                                            Return iReturn
                                        End If
                                        'dataset is deleted, otherwise it would not come to here.
                                    End If
                                Case ApLayer.ApLayerCreation.E_CannotExist
                                    If Not pDataset Is Nothing Then
                                        MsgBox(pDataset.Name & " already exists for Layer " &
                                              input.TagName & " (" & sRasterName & ")." & vbCrLf & " Please select a different name before continuing.",
                                              , sTitle)
                                        iReturn = -10
                                        Return iReturn
                                    End If
                            End Select
                        End If

                    ElseIf input.LayerType = ApLayer.ApLayerType.FeatureLayer Or input.LayerType = ApLayer.ApLayerType.TableLayer Then
                        ' Feature and table outputs need an openable target workspace; a Nothing
                        ' result stops with 5.
                        pWk1 = pUtils.OpenVectorWorkSpace(input.TargetLocation,
                                                          pApProgMgr.pApp.hWnd)
                        If pWk1 Is Nothing Then
                            'target workspace needs to exist , otherwise it crashed already at
                            'creating the xml folder structure and/or copying the resource files
                            MsgBox("WorkSpace: " & input.TargetLocation & " does not exist.")
                            iReturn = 5
                            Return iReturn
                        ElseIf input.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                            ' Shapefile folders, local geodatabases and remote geodatabases each
                            ' get their helper; any other workspace type is passed through without
                            ' preparation.
                            Select Case pWk1.Type
                                Case esriWorkspaceType.esriFileSystemWorkspace
                                    iTemp = OutputShapefileMgr(pWk1,
                                                    input,
                                                    sErrMsg)
                                    'does not yet exist
                                    If iTemp <> 0 Then
                                        iReturn = iTemp
                                        Return iReturn
                                    End If
                                Case esriWorkspaceType.esriLocalDatabaseWorkspace
                                    iTemp = OutputFeatureLayerMgr(pWk1,
                                                                  input,
                                                                  pInputWk,
                                                                  sErrMsg)
                                    If iTemp <> 0 Then
                                        iReturn = iTemp
                                        Return iReturn
                                    End If
                                Case esriWorkspaceType.esriRemoteDatabaseWorkspace
                                    iTemp = OutputFeatureLayerMgr(pWk1,
                                                                  input,
                                                                  pInputWk,
                                                                  sErrMsg)
                                    If iTemp <> 0 Then
                                        iReturn = iTemp
                                        Return iReturn
                                    End If
                                Case Else
                            End Select
                        Else
                            ' OutputTableLayerMgr is declared Boolean, so any non-zero code it
                            ' computes arrives here as True and, stored in the Integer iTemp, as
                            ' -1; a table failure therefore makes InputProcessor return -1.
                            iTemp = OutputTableLayerMgr(pWk1,
                                                    input,
                                                    pInputWk,
                                                    sErrMsg)
                            If iTemp Then
                                iReturn = iTemp
                                Return iReturn
                            End If
                        End If
                        ' Only geodatabase targets with a LayerKey get their key recorded in the
                        ' layer-key tables; the table and column names are passed as literals.
                        If pWk1.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                            If input.LayerKey <> "" Then
                                pApProgMgr.UpdateLayerKey(pWk1,
                                                          input,
                                                          sLastLoadedConfig,
                                                          "HYDROIDTABLE",
                                                          "LAYERKEYTABLE",
                                                          "LAYERKEY",
                                                          "HYDROID",
                                                          "LAYERNAME")
                            End If
                        End If
                    End If
                    ' Output layers receive the same parameter and field merge from the original
                    ' copy as the inputs above, with the same rules for existing keys and fields.
                    Try
                        input0 = cLayersOrg.GetApLayerByTagName(input.TagName)
                        If input0 IsNot Nothing Then
                            If input.AdditionalParams = "" Then
                                input.AdditionalParams = input0.AdditionalParams
                                input.GetAdditionalParams(input.AdditionalParams, ";", "=", True)
                            Else
                                cTemp = input0.GetAdditionalParams("", ";", "=", False)
                                If cTemp IsNot Nothing Then
                                    Dim sKey As String
                                    Dim sValue As String
                                    For Each sKey In cTemp.ReturnKeys
                                        sValue = cTemp.GetValueString(sKey, "")
                                        Try
                                            If input.GetAdditionalParams("", ";", "=", False) IsNot Nothing Then
                                                input.GetAdditionalParams("", ";", "=", False).Add(sValue, sKey)
                                            Else
                                                input.GetAdditionalParams(input.AdditionalParams, ";", "=", True).Add(sValue, sKey)
                                            End If

                                            If Not input.AdditionalParams.Contains(sKey & input.KeyValueSep) Then
                                                input.AdditionalParams = input.AdditionalParams &
                                                                   input.ParamSep & sKey &
                                                                   input.KeyValueSep & sValue
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            End If
                            If input0.Fields IsNot Nothing Then
                                Dim fd As ApField
                                For Each fd In input0.Fields.Values
                                    'SetAddparameters
                                    'all indirect layer still have other info in xmlnode
                                    'the output layer alonee has the transformed identity information
                                    'so we do this then we can check does not have to
                                    'be done for output, either if they are geo-spatially
                                    'related (like watershed cdl or watershed NLCD)
                                    'add a function to addtional parameters so we can check if
                                    'all identity fields are present, are correct.

                                    Try
                                        If fd.AdditionalParams <> "" Then
                                            Dim fdInput As ApField = input.Fields.GetApFieldByName(fd.Name)
                                            If fdInput Is Nothing Then
                                                input.Fields.Add(fd, fd.Name)
                                            ElseIf fdInput.AdditionalParams = "" Then
                                                fdInput.AdditionalParams = fd.AdditionalParams
                                                fdInput.GetAdditionalParams(fd.AdditionalParams, ";", "=", True)
                                            Else
                                                cTemp = fd.GetAdditionalParams("", ";", "=", False)
                                                If cTemp IsNot Nothing Then
                                                    Dim sKey As String
                                                    Dim sValue As String

                                                    For Each sKey In cTemp.ReturnKeys
                                                        sValue = cTemp.GetValueString(sKey, "")
                                                        If fdInput.GetAdditionalParams("", ";", "=", False) IsNot Nothing Then
                                                            fdInput.GetAdditionalParams("", ";", "=", False).Add(sValue, sKey)
                                                        Else
                                                            fdInput.GetAdditionalParams(fdInput.AdditionalParams, ";", "=", True).Add(sValue, sKey)
                                                        End If
                                                        If Not fdInput.AdditionalParams.Contains(sKey & input.KeyValueSep) Then
                                                            fdInput.AdditionalParams = fdInput.AdditionalParams &
                                                                               fdInput.ParamSep & sKey &
                                                                               fdInput.KeyValueSep & sValue
                                                        End If

                                                    Next
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Next
                            End If

                        End If
                    Catch ex As Exception
                    End Try

                    ' Saves the output layer's node, or removes it when the name is K_Null; the
                    ' node removed here is the layer's XMLNode itself rather than one produced by
                    ' AsXmlNode.
                    If input.Name <> ApConfigWork.K_Null Then
                        input.UpdateNode()
                    Else
                        'no need for this input
                        labelNode = input.XMLNode
                        If labelNode IsNot Nothing Then
                            pNode = labelNode.ParentNode
                            If pNode IsNot Nothing Then
                                pNode.RemoveChild(labelNode)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' The exception is both shown and logged, and 10 tells the caller that processing
            ' broke off part-way, with some layers possibly already updated.
            ShowMsg("InputProcessor,-847 " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
            write2Log("InputProcessor,-847" & ex.ToString)
            iReturn = 10
        Finally
            ' Forced collection runs only at debug level 1.
            If (ProgDebugLevel And 1) = 1 Then
                write2Log(sProc, False, iStart)
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' TextChanged handler for output boxes; it re-checks raster names only, and a tag that is not
    ''' an ApLayer only produces a log entry.
    ''' </summary>
    Public Sub VerifyRasterName(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim txt As TextBox
        Try
            txt = sender
            If CType(txt.Tag, ApLayer).LayerType = ApLayer.ApLayerType.RasterLayer Then VerifyRasterName(txt)
        Catch ex As Exception
            write2Log("VerifyRasterName,-864 " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps cboInputsMgr so a bad selection can be undone: the combo's previous text is taken from
    ''' cLastLayerArray by its index in CboInputs, and if cboInputsMgr returns False or throws, that
    ''' text is put back.
    ''' </summary>
    Public Sub cboInputsHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sLastlayerName As String = ""
        Dim cbo As ComboBox = CType(sender, ComboBox)
        Dim oform As ApForm = cbo.FindForm
        oApLayer = cbo.Tag
        Dim iPos As Integer = oform.CboInputs.IndexOf(cbo)
        Dim bOK As Boolean
        If Not bOK Then
            Try
                sLastlayerName = cLastLayerArray(iPos)
                bOK = cboInputsMgr(sender, e)
                If Not bOK Then
                    CboSetText(cbo, sLastlayerName, False, False)
                End If
            Catch ex As Exception
                CboSetText(cbo, sLastlayerName, False, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Resolves the new combo text to a candidate layer, first by Name and then by AliasName. A
    ''' real choice is recorded in cLastLayerArray and shown as a tooltip with the candidate's
    ''' location and dataset, while K_Null sets the tooltip to K_Null. Any exception, such as text
    ''' that matches no candidate, returns False so cboInputsHandler restores the previous text.
    ''' </summary>
    Public Function cboInputsMgr(ByVal sender As Object, ByVal e As System.EventArgs) As Boolean
        Dim sLastlayerName As String = ""
        Dim oLayer1 As ApLayer
        Dim cbo As ComboBox
        Dim input0 As ApLayer
        Dim input1 As ApLayer
        Dim sMsg As String = ""
        Dim iPos As Integer
        Dim oform As ApForm
        Try
            cbo = sender
            oform = cbo.FindForm
            input0 = cbo.Tag
            iPos = oform.CboInputs.IndexOf(cbo)

            input1 = input0.CandidateLayers.GetApLayerByName(cbo.Text)
            If input1 Is Nothing Then
                input1 = input0.CandidateLayers.GetApLayerByName(cbo.Text)
            End If
            If input1 Is Nothing Then
                input1 = input0.CandidateLayers.GetApLayerByAliasName(cbo.Text)
            End If
            If input1.Name <> ApConfigWork.K_Null Then
                ' The configured layer matching the text is searched in the map view's layer nodes
                ' by alias first and by name second; it only steers which tooltip form is used.
                oLayer1 =
                    pApProgMgr.GetApLayerByTagName(cbo.Text,
                                                   ApConfigWork.K_Alias,
                                                   strMapViewPath)
                If oLayer1 Is Nothing Then
                    oLayer1 =
                       pApProgMgr.GetApLayerByTagName(cbo.Text,
                                                      ApConfigWork.K_Name,
                                                      strMapViewPath)
                End If
                If input0.XMLNode IsNot Nothing Then
                    If oLayer1 IsNot Nothing Then
                        If oLayer1.TagName <> "" Then
                            ' sLastlayerName stays empty in this method, so any configured layer
                            ' with a non-empty TagName takes this branch: the alias is recorded,
                            ' and the candidate's dataset is added to the tooltip only when the
                            ' configured input layer has a TargetDataset.
                            If oLayer1.TagName <> sLastlayerName Then
                                cLastLayerArray(iPos) = input1.AliasName
                                If input0.TargetDataset <> "" Then
                                    sMsg = GetPathNameWithBackSlash(input1.TargetLocation) & input1.TargetDataset
                                Else
                                    sMsg = GetPathNameWithBackSlash(input1.TargetLocation)
                                End If
                                oform.pToolTip.SetToolTip(cbo, GetPathNameWithBackSlash(sMsg))
                            Else
                                oform.pToolTip.SetToolTip(cbo,
                                                            GetPathNameWithBackSlash(input1.TargetLocation) &
                                                                GetPathNameWithBackSlash(input1.TargetDataset))
                            End If

                        Else
                            cLastLayerArray(iPos) = input1.AliasName
                            ' For raster candidates the tooltip shows only the location, because
                            ' the raster's own folder or geodatabase already identifies it; other
                            ' layers add the dataset.
                            If input1.LayerType = ApLayer.ApLayerType.RasterLayer Then
                                sMsg = GetPathNameWithBackSlash(input1.TargetLocation)
                            Else
                                sMsg = GetPathNameWithBackSlash(input1.TargetLocation) &
                                                    GetPathNameWithBackSlash(input1.TargetDataset)
                            End If
                            oform.pToolTip.SetToolTip(cbo, GetPathNameWithBackSlash(sMsg))
                        End If
                    Else
                        cLastLayerArray(iPos) = input1.AliasName
                        If input1.LayerType = ApLayer.ApLayerType.RasterLayer Then
                            sMsg = input1.TargetLocation
                        Else
                            sMsg = GetPathNameWithBackSlash(input1.TargetLocation) &
                                    input1.TargetDataset
                        End If
                        oform.pToolTip.SetToolTip(cbo, GetPathNameWithBackSlash(sMsg))
                    End If
                Else
                    cLastLayerArray(iPos) = input1.AliasName
                    If input1.LayerType = ApLayer.ApLayerType.RasterLayer Then
                        sMsg = input1.TargetLocation
                    Else
                        sMsg = GetPathNameWithBackSlash(input1.TargetLocation) &
                                input1.TargetDataset
                    End If
                    oform.pToolTip.SetToolTip(cbo, GetPathNameWithBackSlash(sMsg))
                End If
            Else
                oform.pToolTip.SetToolTip(cbo, ApConfigWork.K_Null)
            End If
            Try
                ' The status message is wrapped separately, so a failure to report does not turn
                ' an accepted selection into a rejected one.
                pApProgMgr.SetMsg(CType(cbo.Tag, ApLayer).TagName & ": " & sMsg)
            Catch ex As Exception
                write2Log("cboInputsMgr,-974 " & ex.Message, False)
            End Try
            Return True
        Catch ex As Exception
            write2Log("cboInputsMgr,-979 " & ex.Message, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every candidate alias in the combo box and preselects the layer's current alias when
    ''' it already has a map layer or table, otherwise K_Null. The tooltip is set from the
    ''' preselected candidate's location and dataset. Returns 0 on success; an exception, including
    ''' a layer with no candidate list, shows a message and returns 1.
    ''' </summary>
    Public Function SetCboInputs(ByVal cboBox As ComboBox,
                         ByVal oLayer As ApLayer,
                         ByVal pForm As ApForm) As Integer
        Dim opLayer As ApLayer
        Dim cTargetLayersIn As ApLayers
        Dim lResult As Integer
        Dim sTempLoc As String
        Try
            lResult = 0
            cboBox.Items.Clear()
            cboBox.Text = ""
            cTargetLayersIn = oLayer.CandidateLayers
            If cTargetLayersIn.Count > 0 Then
                For Each opLayer In cTargetLayersIn.Values
                    cboBox.Items.Add(opLayer.AliasName)
                    lResult = 1
                Next
                If cboBox.Items.Count > 0 Then
                    If oLayer.pLayer IsNot Nothing Or oLayer.pTable IsNot Nothing Then
                        CboSetText(cboBox, oLayer.AliasName, False, False)
                        If oLayer.AliasName = cboBox.Text Then lResult = 2
                    ElseIf oLayer.pTable IsNot Nothing Then
                        CboSetText(cboBox, oLayer.AliasName, False, False)
                        If oLayer.AliasName = cboBox.Text Then lResult = 2
                    Else
                        CboSetText(cboBox, ApConfigWork.K_Null, False, False)
                    End If
                    ' The tooltip follows whatever CboSetText actually selected, so when the alias
                    ' is not in the list no candidate is found and no tooltip is set.
                    opLayer = cTargetLayersIn.GetApLayerByAliasName(cboBox.Text)
                    If opLayer IsNot Nothing Then
                        sTempLoc = opLayer.TargetLocation
                        If opLayer.TargetDataset <> "" Then
                            pForm.pToolTip.SetToolTip(cboBox,
                                                GetPathNameWithBackSlash(sTempLoc) &
                                                    GetPathNameWithBackSlash(opLayer.TargetDataset))
                        Else
                            pForm.pToolTip.SetToolTip(cboBox, GetPathNameWithBackSlash(sTempLoc))
                        End If
                    End If
                Else
                    cboBox.Items.Clear()
                End If
            End If
            lResult = 0
        Catch ex As Exception
            MsgBox("SetCboInputs,-1030 " & ex.ToString)
            lResult = 1
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Enables the button named "cmdok" (matched without regard to case) only when every input
    ''' combo shows non-blank text; with no input layers it is enabled. A form without such a button
    ''' raises an exception that is ignored.
    ''' </summary>
    Private Sub UpdateOKButton(ByVal oForm As ApForm)
        Dim cbo1 As ComboBox
        Dim bOK As Boolean = True
        Dim cmd1 As Button
        Try
            cmd1 = GetControlByName(oForm,
                                    "cmdok")
            If iInputLayers > 0 Then
                For Each cbo1 In oForm.CboInputs
                    If Trim(cbo1.Text) = "" Then
                        bOK = False
                    End If
                Next
            End If
            cmd1.Enabled = bOK
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' 1. updates paths in least array
    ''' 2. updates target locations
    ''' 3. takes care of path maintenance when layer  shows in map
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function OutputTableLayerMgr(ByRef pWorkspace As IWorkspace,
                                   ByRef oApLayer As ApLayer,
                                   ByVal pSchemaWorkspace As IWorkspace,
                                   Optional ByRef strMsg As String = "") As Boolean
        ' Prepares a standalone output table according to CanCreate and returns a status code (1
        ' for edit-state failures, rejections and refused prompts, -10 when the table must not
        ' exist, 10 on exceptions with the error appended to strMsg, else 0). The Boolean return
        ' type reduces this to False for 0 and True otherwise.
        Dim iReturn As Integer
        Try
            Dim pTable As ITable
            Dim pDataset As IDataset
            Dim sName1 As String = oApLayer.AliasName
            sName1 = IIf(sName1 = "", oApLayer.Name, sName1)
            ' Output changes are refused unless ChkEditState agrees with the application's current
            ' edit state.
            If Not pUtils.ChkEditState(pApProgMgr.pApp) Then
                iReturn = 1
                Return iReturn
            End If
            pTable = pUtils.GetpTableInWorkspace(pWorkspace,
                                                       oApLayer.Name)
            ' The table found by name, or Nothing, is also viewed as a dataset so its name can be
            ' shown and it can be deleted.
            pDataset = pTable
            Select Case oApLayer.CanCreate
                Case ApLayer.ApLayerCreation.E_CanNotCreate
                    If pDataset IsNot Nothing Then
                        MsgBox(pDataset.Name & " already exists for Layer " &
                               oApLayer.TagName & " (" & sName1 & "). Please remove the dataset before continuing.", , sTitle)
                        iReturn = 1
                        Return iReturn
                    End If
                ' On Yes, the table is taken out of the map's standalone table collection before
                ' the dataset is deleted; No and Cancel both return 1.
                Case ApLayer.ApLayerCreation.E_CreatedByBIF
                    If pTable IsNot Nothing Then
                        Dim lAssign As MsgBoxResult = MsgBox(pDataset.Name & " already exists for Layer " &
                                                             oApLayer.TagName & " (" & sName1 &
                                                             ")." & vbCrLf & "Would you like to overwrite the dataset ?",
                                                     MsgBoxStyle.YesNoCancel,
                                                     Me.sTitle)
                        sName1 = IIf(oApLayer.AliasName = "",
                                     oApLayer.Name,
                                     oApLayer.AliasName)
                        If lAssign = MsgBoxResult.Yes Then
                            'do what is to be done
                            Dim pTable1 As ITable = pUtils.GetpTable(pApProgMgr.pMap,
                                                                     oApLayer.Name,
                                                                     esriDatasetType.esriDTTable,
                                                                     "")
                            If pTable1 IsNot Nothing Then
                                Dim pTableC As ESRI.ArcGIS.Carto.ITableCollection =
                                    CType(pApProgMgr.pMap, ESRI.ArcGIS.Carto.ITableCollection)
                                pTableC.RemoveTable(pTable1)
                            End If
                            oApLayer.pTable = Nothing
                            pTable1 = Nothing
                            pTable = Nothing
                            If pDataset.CanDelete Then
                                pDataset.Delete()
                            Else
                                MsgBox("Cannot delete layer: " & pDataset.Name & vbCrLf &
                                       "Please exit, use ArcCatalog to delete the dataset, or select a different Name.", , Me.sTitle)
                                iReturn = 1
                                Return iReturn
                            End If
                        Else
                            iReturn = 1
                            Return iReturn
                        End If
                        'dataset is deleted, otherwise it would not come to here.
                        oApLayer.pTable = Nothing
                    End If
                Case ApLayer.ApLayerCreation.E_CanCreateOrAppend,
                        ApLayer.ApLayerCreation.E_CanCreateAndClear,
                        ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent,
                        ApLayer.ApLayerCreation.E_CanCreateAndClearSilent,
                        ApLayer.ApLayerCreation.E_CanCreateOrAppendVerbose,
                        ApLayer.ApLayerCreation.E_CanCreateAndClearVerbose,
                        ApLayer.ApLayerCreation.E_CanCreateOrAppendVerboseNC,
                        ApLayer.ApLayerCreation.E_CanCreateAndClearVerboseNC
                    ' A missing table is created and added to the map; an existing one is added
                    ' only when the map does not already list a table with that dataset name, so
                    ' it is not shown twice.
                    If pTable Is Nothing Then
                        pTable = pUtils.CreatepTable(pWorkspace,
                                          oApLayer.Name,
                                          Nothing)
                        oApLayer.pTable = pTable
                        Dim pTableC As ESRI.ArcGIS.Carto.ITableCollection =
                                    CType(pApProgMgr.pMap, ESRI.ArcGIS.Carto.ITableCollection)
                        pTableC.AddTable(pTable)
                    Else
                        Dim pTableC As ESRI.ArcGIS.Carto.ITableCollection =
                                    CType(pApProgMgr.pMap, ESRI.ArcGIS.Carto.ITableCollection)
                        pDataset = pTable
                        Dim pTable1 As ITable =
                                  pUtils.GetpTable(pApProgMgr.pMap,
                                               pDataset.Name,
                                               esriDatasetType.esriDTTable,
                                               "")
                        If pTable1 Is Nothing Then
                            pTableC.AddTable(pTable)
                        End If
                    End If
                    oApLayer.pTable = pTable
                    ' Configured fields are checked against the schema workspace; a failure shows
                    ' strMsg when there is one and returns 1.
                    If oApLayer.Fields.Count > 0 Then
                        iReturn = pUtils.AllFieldsOk(pApProgMgr.pApp,
                                                     oApLayer,
                                                     oApLayer.Fields,
                                                     pSchemaWorkspace,
                                                     strMsg)
                        If iReturn Then
                            If strMsg = "" Then
                            Else
                                MsgBox(strMsg)
                            End If
                            iReturn = 1
                            Return iReturn
                        End If
                    End If
                    ' Clearing rules: AndClear and AndClearSilent remove all rows without asking,
                    ' AndClearVerbose asks first, AndClearVerboseNC clears without asking,
                    ' OrAppendVerbose asks before appending, and the other append modes keep
                    ' existing rows.
                    If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClear Or
                        oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearSilent Then
                        If Not pTable Is Nothing Then
                            If pTable.RowCount(Nothing) > 0 Then pUtils.RemoveAllRecords(pApProgMgr.pApp,
                                                                                          pTable,
                                                                                          pWorkspace)
                        End If
                    Else
                        If pTable IsNot Nothing Then
                            pDataset = pTable
                            If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearVerbose Or
                            oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearVerboseNC Then
                                If pTable.RowCount(Nothing) > 0 Then
                                    If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearVerbose Then
                                        Dim lResult1 As Integer = MsgBox("Clear all records in " & pDataset.Name & "?", MsgBoxStyle.OkCancel)
                                        If lResult1 <> MsgBoxResult.Ok Then
                                            iReturn = 1
                                            Return iReturn
                                        End If
                                    End If
                                    pUtils.RemoveAllRecords(pApProgMgr.pApp,
                                                             pTable, pWorkspace)

                                End If
                            Else
                                If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppendVerbose Then
                                    Dim lResult1 As Integer = MsgBox("Append records to " & pDataset.Name & "?", MsgBoxStyle.OkCancel)
                                    If lResult1 <> MsgBoxResult.Ok Then
                                        iReturn = 1
                                        Return iReturn
                                    End If
                                End If
                            End If
                        End If
                    End If
                ' An existing table under E_CannotExist shows a message and sets -10 but does not
                ' return early, so -10 is the final code.
                Case ApLayer.ApLayerCreation.E_CannotExist
                    If pTable IsNot Nothing Then
                        MsgBox(oApLayer.Name & " already exists for Layer " &
                               oApLayer.TagName & " (" & sName1 & ")." & vbCrLf & "Please select a different name before continuing.",
                               , sTitle)
                        iReturn = -10
                    End If
            End Select
        Catch ex As Exception
            If strMsg = "" Then
                strMsg = "From OutputTableLayerMgr: " & ex.ToString
            Else
                strMsg = strMsg & vbCrLf & "From OutputTableLayerMgr: " & ex.ToString
            End If
            iReturn = 10
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Prepares a geodatabase feature class output. It finds or creates the target feature dataset,
    ''' finds the class in it or in any dataset, and then applies the CanCreate rules: create with
    ''' subtypes copied from a schema class, reuse with a prompt when the class sits in another
    ''' dataset, or clear or append with optional prompts. iStep records progress for the error text
    ''' built at ExitHere. There is no Try, so exceptions before the subtype step propagate to the
    ''' caller, where InputProcessor turns them into 10.
    ''' </summary>
    Friend Function OutputFeatureLayerMgr(ByRef pWorkspace As IWorkspace,
                                 ByRef oApLayer As ApLayer,
                                 ByVal pSchemaWorkspace As IWorkspace,
                                 Optional ByRef strMsg As String = "") As Integer
        Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pTable As ITable
        Dim pFCDataset As IDataset
        Dim iReturn As Integer
        Dim sName1 As String
        Dim pDataset As IDataset
        Dim psr As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
        sName1 = oApLayer.AliasName
        sName1 = IIf(sName1 = "",
                     oApLayer.Name,
                     sName1)
        ' Output changes are refused with 1 unless ChkEditState agrees with the application's
        ' current edit state.
        Dim bOK1 As Boolean = pUtils.ChkEditState(pApProgMgr.pApp)
        If Not bOK1 Then
            iReturn = 1
            GoTo ExitHere
        End If
        Dim iStep As Integer = 0
        Dim psrTol As ESRI.ArcGIS.Geometry.ISpatialReferenceTolerance
        Dim psrRes As ESRI.ArcGIS.Geometry.ISpatialReferenceResolution
        ' The map's spatial reference, after default XY, M and Z resolution and tolerance are
        ' applied, becomes the reference for a newly created feature dataset and feature class;
        ' without a map reference both are created with Nothing.
        If pApProgMgr.pMap IsNot Nothing Then
            If pApProgMgr.pMap.SpatialReference IsNot Nothing Then
                psr = pApProgMgr.pMap.SpatialReference
                'justprepare the projected coordination system
                psrRes = psr
                psrTol = psr
                psrRes.SetDefaultXYResolution()
                psrRes.SetDefaultMResolution()
                psrRes.SetDefaultZResolution()
                psrTol.SetDefaultMTolerance()
                psrTol.SetDefaultXYTolerance()
                psrTol.SetDefaultZTolerance()
            End If
        End If
        ' A missing target feature dataset is created, and a newly created one cannot contain the
        ' class yet, so pFCDataset is set to Nothing; creation failure returns 1.
        pDataset = pUtils.GetDatasetByName(0,
                                           oApLayer.TargetLocation,
                                           "",
                                           oApLayer.TargetDataset,
                                           esriDatasetType.esriDTFeatureDataset,
                                           pWorkspace)
        iStep = 1
        If pDataset Is Nothing Then
            pDataset = pUtils.CreateDataset(oApLayer.TargetDataset, pWorkspace, psr)
            iStep = 2
            If pDataset Is Nothing Then
                'the target device could be a hard ware failure, not all info was wrong
                iReturn = 1
                GoTo ExitHere
            End If
            pApProgMgr.SetMsg(pDataset.Name & " is created.")
            pFCDataset = Nothing
        Else
            pFCDataset = pUtils.GetDatasetByName(0,
                                             oApLayer.TargetLocation,
                                             oApLayer.TargetDataset,
                                             oApLayer.Name,
                                             esriDatasetType.esriDTFeatureClass,
                                             pWorkspace)
            iStep = 4
        End If
        ' When the class is not in the target dataset, every dataset is searched, because a
        ' same-named class elsewhere in the geodatabase would block creating a new one.
        If pFCDataset Is Nothing Then
            iStep = 5
            pFCDataset = pUtils.GetDatasetByName(0,
                                             oApLayer.TargetLocation,
                                             "*",
                                             oApLayer.Name,
                                             esriDatasetType.esriDTFeatureClass,
                                             pWorkspace)
        End If
        'just do not ask users to assign names
        Select Case oApLayer.CanCreate
            Case ApLayer.ApLayerCreation.E_CanNotCreate
                iStep = 10
                If pFCDataset IsNot Nothing Then
                    MsgBox(pFCDataset.Name & " already exists for Layer " &
                          oApLayer.TagName & " (" & sName1 & "). Please remove the dataset before continuing.", , sTitle)
                    iReturn = 1
                    GoTo ExitHere
                End If
            Case ApLayer.ApLayerCreation.E_CreatedByBIF
                iStep = 12
                If pFCDataset IsNot Nothing Then
                    Dim lResult As Integer = MsgBox(pFCDataset.Name &
                                                    " already exists for Layer " &
                                                    oApLayer.TagName & " (" & sName1 & ")." & vbCrLf & "Would you like to overwrite the dataset ?",
                                                   MsgBoxStyle.YesNoCancel,
                                                   Me.sTitle)
                    sName1 = IIf(oApLayer.AliasName = "",
                                 oApLayer.Name,
                                 oApLayer.AliasName)
                    ' MsgBox returns 6 for Yes and 7 for No; on Yes the map layer with the
                    ' alias-or-name is removed and the class deleted, while No and Cancel both
                    ' return 1.
                    If lResult = 6 Then
                        iStep = 14
                        Dim pLayer1 As ESRI.ArcGIS.Carto.ILayer =
                            pUtils.GetpLayerByName(pApProgMgr.pMap,
                                                   sName1, False)
                        '(from catalog tree)
                        'then need to delete the layer from the TOC,
                        'then need to delete the dataset.
                        If pLayer1 IsNot Nothing Then
                            pApProgMgr.pMap.DeleteLayer(pLayer1)
                        End If
                        oApLayer.pLayer = Nothing
                        pLayer1 = Nothing
                        iStep = 16
                        If pFCDataset.CanDelete Then
                            pFCDataset.Delete()
                        Else
                            MsgBox("Cannot delete layer: " & pFCDataset.Name & vbCrLf &
                                   "Please exit, use ArcCatalog to delete the dataset, or select a different Name.",
                                   , sTitle)
                            iReturn = 1
                            GoTo ExitHere
                        End If
                        iStep = 18
                    ElseIf lResult = 7 Then
                        iReturn = 1
                        GoTo ExitHere
                    Else
                        iReturn = 1
                        GoTo ExitHere
                    End If
                    'dataset is deleted, otherwise it would not come to here.
                End If
            Case ApLayer.ApLayerCreation.E_CanCreateOrAppend,
                    ApLayer.ApLayerCreation.E_CanCreateAndClear,
                    ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent,
                    ApLayer.ApLayerCreation.E_CanCreateAndClearSilent,
                    ApLayer.ApLayerCreation.E_CanCreateOrAppendVerbose,
                    ApLayer.ApLayerCreation.E_CanCreateAndClearVerbose,
                    ApLayer.ApLayerCreation.E_CanCreateOrAppendVerboseNC,
                    ApLayer.ApLayerCreation.E_CanCreateAndClearVerboseNC
                iStep = 20
                ' With no class anywhere, a new feature class with OID and Shape fields, the
                ' layer's feature and shape types, HasM and HasZ is created in the target dataset
                ' and wrapped in a new feature layer, and the configured fields are then checked
                ' and added.
                If pFCDataset Is Nothing Then
                    If Not pDataset Is Nothing Then
                        iStep = 22
                        pFLayer = New ESRI.ArcGIS.Carto.FeatureLayer
                        Dim pTargetTable As ESRI.ArcGIS.Geodatabase.IFeatureClass = pUtils.CreateDatasetFeatureClass(pDataset,
                                                                             oApLayer.Name,
                                                                             oApLayer.FeatureType,
                                                                             oApLayer.ShapeType,
                                                                             Nothing,
                                                                             Nothing,
                                                                             Nothing,
                                                                             "",
                                                                             "OID",
                                                                             "Shape",
                                                                             psr,
                                                                             oApLayer.HasM,
                                                                             oApLayer.HasZ,
                                                                             0)
                        pFLayer.FeatureClass = pTargetTable
                        oApLayer.pLayer = pFLayer
                        If oApLayer.Fields.Count > 0 Then
                            iReturn = pUtils.AllFieldsOk(pApProgMgr.pApp,
                                                         oApLayer,
                                                         oApLayer.Fields,
                                                         pSchemaWorkspace,
                                                         strMsg)
                            If iReturn <> 0 Then
                                If strMsg <> "" Then
                                    ShowMessage(strMsg, "From OutputFeatureLayerMgr",
                                                MessageBoxButtons.OK,
                                                MessageBoxIcon.None,
                                                MessageBoxDefaultButton.Button1,
                                                0,
                                                False,
                                                -1L)
                                End If
                                iReturn = 1
                                GoTo ExitHere
                            End If
                        End If
                        iStep = 24
                        If pTargetTable IsNot Nothing Then
                            ' SubTypeName names a class in the schema workspace, as "owner/name",
                            ' "owner\name" or a plain name: "owner1/Streams" splits into owner
                            ' "owner1" and name "Streams".
                            If oApLayer.SubTypeName <> "" Then
                                iStep = 26
                                If pSchemaWorkspace IsNot Nothing Then
                                    Dim pFeatureClass1 As ESRI.ArcGIS.Geodatabase.IFeatureClass
                                    Dim pST As ESRI.ArcGIS.Geodatabase.ISubtypes
                                    Dim pST1 As ESRI.ArcGIS.Geodatabase.ISubtypes
                                    Dim pSubTypes As IEnumSubtype
                                    Dim lNext As Long
                                    Dim sOwner As String
                                    Dim sName As String
                                    Dim ars() As String = Nothing
                                    Dim lResult As Long = pUtils.pUtilsSup.StringParser(oApLayer.SubTypeName, "/", ars)
                                    If lResult <> 2 Then
                                        lResult = pUtils.pUtilsSup.StringParser(oApLayer.SubTypeName, "\", ars)
                                    End If
                                    If lResult = 2 Then
                                        sOwner = ars(0)
                                        sName = ars(1)
                                        pFeatureClass1 = pUtils.GetDatasetByName(pApProgMgr.pApp.hWnd,
                                                                                 "",
                                                                                 sOwner,
                                                                                 sName,
                                                                                 esriDatasetType.esriDTFeatureClass,
                                                                                 pSchemaWorkspace)
                                    Else
                                        pFeatureClass1 = pUtils.GetDatasetByName(pApProgMgr.pApp.hWnd,
                                                                                 "",
                                                                                 "",
                                                                           oApLayer.SubTypeName,
                                                                           esriDatasetType.esriDTFeatureClass,
                                                                           pSchemaWorkspace)
                                    End If
                                    iStep = 28
                                    ' From here on errors are skipped instead of raised, so a
                                    ' failed subtype copy does not stop the layer from being added
                                    ' to the map.
                                    On Error Resume Next
                                    If pFeatureClass1 IsNot Nothing Then
                                        pST = CType(pFeatureClass1, ESRI.ArcGIS.Geodatabase.ISubtypes)

                                        pST1 = CType(pTargetTable, ESRI.ArcGIS.Geodatabase.ISubtypes)

                                        ' Subtypes are copied only when the new class has the
                                        ' source's subtype field. IEnumSubtype.Next writes each
                                        ' subtype's code into lNext, so AddSubtype reuses the
                                        ' source codes, and the loop ends on an empty name or when
                                        ' Next reports code 0.
                                        If pTargetTable.Fields.FindField(pST.SubtypeFieldName) >= 0 Then
                                            pST1.SubtypeFieldName = pST.SubtypeFieldName
                                            pSubTypes = pST.Subtypes
                                            pSubTypes.Reset()
                                            lNext = 1
                                            Dim sSubtypeName As String = pSubTypes.Next(lNext)
                                            While sSubtypeName <> ""
                                                pST1.AddSubtype(CInt(lNext), sSubtypeName)
                                                ' The default subtype code is copied only while the
                                                ' target still has 0 as its default.
                                                If pST1.DefaultSubtypeCode = 0 Then pST1.DefaultSubtypeCode =
                                                    pST.DefaultSubtypeCode
                                                lNext = lNext + 1
                                                sSubtypeName = pSubTypes.Next(lNext)
                                                If lNext = 0 Then Exit While
                                            End While
                                            iStep = 30
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        iStep = 32
                        ' The new layer is named by alias, or by Name when the alias is empty, and
                        ' added to the map so later steps and the caller can find it there.
                        pFLayer.Name = IIf(oApLayer.AliasName = "", oApLayer.Name, oApLayer.AliasName)
                        pApProgMgr.pMap.AddLayer(CType(pFLayer, ESRI.ArcGIS.Carto.ILayer))
                        oApLayer.pLayer = pFLayer
                        iStep = 34

                    End If
                Else
                    'if a layer with the same name has already been added to the map but in a different work space, they will conflict!
                    iStep = 36
                    Dim sTargetDataset As String = UCase(oApLayer.TargetDataset)
                    Dim pfFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = CType(pFCDataset, ESRI.ArcGIS.Geodatabase.IFeatureClass)
                    Dim pFD As ESRI.ArcGIS.Geodatabase.IFeatureDataset = pfFC.FeatureDataset
                    iStep = 38
                    ' The class exists but lies in a feature dataset whose base name differs from
                    ' TargetDataset; the user must confirm with OK to use it, and Cancel returns
                    ' 1.
                    If Not pUtils.pUtilsSup.HasSameBaseName(UCase(Trim(pFD.Name)),
                                                            UCase(Trim(sTargetDataset))) Then
                        Dim lResult As Integer = MsgBox("Overwrite " & pfFC.AliasName & " found in: " & pFD.Name & "?" &
                                                        vbCrLf & "TargetDataset was set to: " & oApLayer.TargetDataset & " under " & oApLayer.TargetLocation,
                                                         MsgBoxStyle.OkCancel)
                        If Not lResult = MsgBoxResult.Ok Then
                            iReturn = 1
                            GoTo ExitHere
                        End If
                    End If
                    ' A map layer already showing this dataset is reused; otherwise a new layer
                    ' for the existing class is added to the map.
                    pFLayer = pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, oApLayer.Name, "")
                    iStep = 40
                    If pFLayer Is Nothing Then
                        pFLayer = New ESRI.ArcGIS.Carto.FeatureLayer
                        pFLayer.FeatureClass = CType(pFCDataset, ESRI.ArcGIS.Geodatabase.IFeatureClass)
                        pFLayer.Name = IIf(oApLayer.AliasName = "", oApLayer.Name, oApLayer.AliasName)
                        pApProgMgr.pMap.AddLayer(CType(pFLayer, ESRI.ArcGIS.Carto.ILayer))
                        oApLayer.pLayer = pFLayer
                    End If
                    iStep = 42
                    oApLayer.pLayer = pFLayer
                    If oApLayer.Fields.Count > 0 Then
                        iReturn = pUtils.AllFieldsOk(pApProgMgr.pApp,
                                                     oApLayer,
                                                     oApLayer.Fields,
                                                     pSchemaWorkspace,
                                                     strMsg)
                        If iReturn <> 0 Then
                            If strMsg <> "" Then
                                ShowMessage(strMsg, "",
                                            MessageBoxButtons.OK,
                                            MessageBoxIcon.None,
                                            MessageBoxDefaultButton.Button1,
                                            0,
                                            False,
                                            -1L)
                            End If
                            iReturn = 1
                            GoTo ExitHere
                        End If
                    End If
                    iStep = 44
                End If
                ' Clearing rules match the table helper: AndClear and AndClearSilent remove all
                ' features without asking, AndClearVerbose asks first, AndClearVerboseNC clears
                ' without asking, and OrAppendVerbose asks before appending to a valid layer. The
                ' layer is found in the map by dataset name.
                If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClear Or
                    oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearSilent Then
                    iStep = 45
                    pFLayer = pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, oApLayer.Name, "")
                    If pFLayer IsNot Nothing Then
                        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFLayer.FeatureClass
                        If pFC IsNot Nothing Then
                            If pFC.FeatureCount(Nothing) > 0 Then
                                pTable = CType(pFC, ESRI.ArcGIS.Geodatabase.ITable)
                                pUtils.RemoveAllRecords(pApProgMgr.pApp,
                                                              pTable, pWorkspace)
                            End If
                        End If
                    End If
                    iStep = 46
                ElseIf oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearVerbose Or
                    oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearVerboseNC Then
                    pFLayer = pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, oApLayer.Name, "")
                    If pFLayer IsNot Nothing Then
                        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFLayer.FeatureClass
                        If pFC IsNot Nothing Then
                            If pFC.FeatureCount(Nothing) > 0 Then
                                If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearVerbose Then
                                    '.Name is not a good property to report after user selection
                                    Dim lResult1 As Integer = MsgBox("Clear all records in " & pFC.AliasName & "?", MsgBoxStyle.OkCancel)
                                    If lResult1 <> MsgBoxResult.Ok Then
                                        iReturn = 1
                                        GoTo ExitHere
                                    End If
                                End If
                                pTable = CType(pFLayer.FeatureClass, ESRI.ArcGIS.Geodatabase.ITable)
                                pUtils.RemoveAllRecords(pApProgMgr.pApp,
                                                              pTable, pWorkspace)
                            End If
                        End If
                    End If
                    iStep = 48
                ElseIf oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppendVerbose Then
                    iStep = 50
                    pFLayer = pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, oApLayer.Name, "")
                    If pFLayer IsNot Nothing Then
                        If pFLayer.Valid Then
                            Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFLayer.FeatureClass
                            iStep = 52
                            If pFC IsNot Nothing Then
                                Dim lResult1 As Integer = MsgBox("Append records to " & pFC.AliasName & "?", MsgBoxStyle.OkCancel)
                                If lResult1 <> MsgBoxResult.Ok Then
                                    iReturn = 1
                                    GoTo ExitHere
                                End If
                            End If
                        End If
                    End If
                End If
            Case ApLayer.ApLayerCreation.E_CannotExist
                iStep = 60
                If pFCDataset IsNot Nothing Then
                    MsgBox(pFCDataset.Name & " already exists for Layer " &
                          oApLayer.TagName & " (" & sName1 & ")." & vbCrLf & "Please select a different name before continuing.", , sTitle)
                    iReturn = -10
                    GoTo ExitHere
                End If
        End Select
        ' Normal completion returns 0 without passing through ExitHere.
        OutputFeatureLayerMgr = 0
        Exit Function
' Every jump here has already set a non-zero iReturn; when an error is recorded in Err, its
' number, description and the last iStep are appended to strMsg for the caller.
ExitHere:
        If Err.Number <> 0 Then
            If strMsg = "" Then
                strMsg = "From OutputFeatureLayerMgr: " & Err.Number & ", " & Err.Description & ", lNumber=" & iStep
            Else
                strMsg = strMsg & vbCrLf & "From OutputFeatureLayerMgr: " & Err.Number & ", " & Err.Description & ", lNumber=" & iStep
            End If
        End If
        If iReturn = 0 Then
            iReturn = Err.Number
            MsgBox(strMsg)
        End If
        OutputFeatureLayerMgr = iReturn
    End Function

    ''' <summary>
    ''' Prepares a shapefile output in a file-system workspace. The target folder is the workspace
    ''' path joined with TargetDataset, created if needed, and the shapefile is looked up there by
    ''' Name. The CanCreate rules and return codes are the same as in OutputFeatureLayerMgr. strMsg
    ''' is passed ByVal, so field-check messages do not reach the caller.
    ''' </summary>
    Friend Function OutputShapefileMgr(ByVal pWorkspace As IWorkspace,
                                       ByVal oApLayer As ApLayer,
                                       Optional ByVal strMsg As String = "") As Integer
        Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pTable As ITable
        Dim pDataset As IDataset
        Dim iReturn As Integer
        Dim sName1 As String
        Dim pDataset1 As IDataset = Nothing
        Dim sTargetFileName As String
        iReturn = 0
        Try
            sName1 = oApLayer.AliasName
            sName1 = IIf(sName1 = "", oApLayer.Name, sName1)
            If pUtils.ChkEditState(pApProgMgr.pApp) = False Then
                iReturn = 1
                Return iReturn
            End If
            sTargetFileName = pWorkspace.PathName
            sTargetFileName = GetPathNameWithBackSlash(sTargetFileName)
            sTargetFileName = sTargetFileName & oApLayer.TargetDataset
            ' MakeSureDirExist receives the class field bOK ByRef, so its result overwrites the
            ' value InputProcessor stored there.
            MakeSureDirExist(sTargetFileName, bOK)
            pDataset = pUtils.GetDatasetByName(0,
                                           sTargetFileName,
                                           "",
                                           oApLayer.Name,
                                           esriDatasetType.esriDTFeatureClass,
                                           pWorkspace)
            Select Case oApLayer.CanCreate
                Case ApLayer.ApLayerCreation.E_CanNotCreate
                    If pDataset IsNot Nothing Then
                        MsgBox(pDataset.Name & " already exists for Layer " &
                              oApLayer.TagName & " (" & sName1 & "). Please remove the dataset before continuing.")
                        iReturn = 1
                        Return iReturn
                    End If
                Case ApLayer.ApLayerCreation.E_CreatedByBIF
                    ' On Yes, the map layer with the alias-or-name is removed before the shapefile
                    ' is deleted; a dataset that cannot be deleted returns 1 with instructions,
                    ' and No and Cancel also return 1.
                    If pDataset IsNot Nothing Then
                        Dim lResult As MsgBoxResult = MsgBox(pDataset.Name & " already exists for Layer " &
                                                              oApLayer.TagName & " (" & sName1 &
                                                              ")." & vbCrLf & " Would you like to overwrite the dataset ?",
                                                              MsgBoxStyle.YesNoCancel,
                                                              sTitle)
                        sName1 = IIf(oApLayer.AliasName = "",
                                         oApLayer.Name,
                                         oApLayer.AliasName)
                        If lResult = MsgBoxResult.Yes Then
                            'do what is to be done
                            Dim pLayer1 As ESRI.ArcGIS.Carto.ILayer
                            pLayer1 =
                                pUtils.GetpLayerByName(pApProgMgr.pMap,
                                                       sName1, False)
                            '(from catalog tree)
                            'then need to delete the layer from the TOC,
                            'then need to delete the dataset.
                            If pLayer1 IsNot Nothing Then
                                pApProgMgr.pMap.DeleteLayer(pLayer1)
                            End If
                            oApLayer.pLayer = Nothing
                            pLayer1 = Nothing
                            If pDataset.CanDelete Then
                                pDataset.Delete()
                            Else
                                ShowMsg("Cannot delete layer: " & pDataset.Name & vbCrLf &
                                       "Please exit, use ArcCatalog to delete the dataset, or select a different Name.",
                                       MsgBoxStyle.OkOnly, "", False, -1L)
                                iReturn = 1
                                Return iReturn
                            End If
                        Else
                            iReturn = 1
                            Return iReturn
                        End If
                        'dataset is deleted, otherwise it would not come to here.
                    End If
                Case ApLayer.ApLayerCreation.E_CanCreateOrAppend,
                    ApLayer.ApLayerCreation.E_CanCreateAndClear,
                    ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent,
                    ApLayer.ApLayerCreation.E_CanCreateAndClearSilent,
                    ApLayer.ApLayerCreation.E_CanCreateOrAppendVerbose,
                    ApLayer.ApLayerCreation.E_CanCreateAndClearVerbose,
                    ApLayer.ApLayerCreation.E_CanCreateOrAppendVerboseNC,
                    ApLayer.ApLayerCreation.E_CanCreateAndClearVerboseNC
                    If pDataset Is Nothing Then
                        If pDataset1 IsNot Nothing Then
                            pFLayer = New ESRI.ArcGIS.Carto.FeatureLayer
                            Dim pTargetTable As ESRI.ArcGIS.Geodatabase.IFeatureClass = pUtils.CreateDatasetFeatureClass(pDataset1,
                                                                                          oApLayer.Name,
                                                                                          oApLayer.FeatureType,
                                                                                          oApLayer.ShapeType,
                                                                                          Nothing,
                                                                                          Nothing,
                                                                                          Nothing,
                                                                                          "",
                                                                                         "OID",
                                                                                         "Shape",
                                                                                         Nothing,
                                                                                         oApLayer.HasM,
                                                                                         oApLayer.HasZ,
                                                                                         0)
                            pFLayer.FeatureClass = pTargetTable
                            pFLayer.Name = IIf(oApLayer.AliasName = "", oApLayer.Name, oApLayer.AliasName)
                            pApProgMgr.pMap.AddLayer(CType(pFLayer, ESRI.ArcGIS.Carto.ILayer))
                            oApLayer.pLayer = pFLayer
                        End If
                    Else
                        ' An existing shapefile is shown in the map under its alias-or-name unless
                        ' a feature layer with that name is already present.
                        pFLayer = Me.pUtils.GetpFeatureLayer(pApProgMgr.pMap,
                                                             IIf(oApLayer.AliasName = "", oApLayer.Name, oApLayer.AliasName),
                                                                 False)
                        If pFLayer Is Nothing Then
                            pFLayer = New ESRI.ArcGIS.Carto.FeatureLayer
                            pFLayer.FeatureClass = CType(pDataset, ESRI.ArcGIS.Geodatabase.IFeatureClass)
                            pFLayer.Name = IIf(oApLayer.AliasName = "",
                                               oApLayer.Name,
                                               oApLayer.AliasName)
                            pApProgMgr.pMap.AddLayer(CType(pFLayer, ESRI.ArcGIS.Carto.ILayer))
                            oApLayer.pLayer = pFLayer
                        End If
                    End If
                    ' Fields are checked without a schema workspace (Nothing is passed), so only
                    ' the layer's own field definitions are used; any failure returns 1.
                    If oApLayer.Fields.Count > 0 Then
                        Dim iFieldsResult As Short = pUtils.AllFieldsOk(pApProgMgr.pApp,
                                                           oApLayer,
                                                           oApLayer.Fields,
                                                           Nothing,
                                                           strMsg)
                        If iFieldsResult <> 0 Then
                            iReturn = 1
                            Return iReturn
                        End If
                    End If
                    ' Clearing and append prompts follow the same CanCreate rules as the
                    ' geodatabase helper, removing all features through RemoveAllRecords when
                    ' clearing applies.
                    If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClear Or
                    oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearSilent Then
                        pFLayer = pUtils.GetpFeatureLayer(pApProgMgr.pMap, IIf(oApLayer.AliasName = "", oApLayer.Name, oApLayer.AliasName), False)
                        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFLayer.FeatureClass
                        If pFC IsNot Nothing Then
                            If pFC.FeatureCount(Nothing) > 0 Then
                                pTable = CType(pFLayer.FeatureClass, ESRI.ArcGIS.Geodatabase.ITable)
                                pUtils.RemoveAllRecords(pApProgMgr.pApp, pTable, pWorkspace)
                            End If
                        End If
                    ElseIf oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearVerbose Or
                                    oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearVerboseNC Then
                        pFLayer = pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, oApLayer.Name, "")
                        If pFLayer IsNot Nothing Then
                            Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFLayer.FeatureClass
                            If pFC IsNot Nothing Then
                                If pFC.FeatureCount(Nothing) > 0 Then
                                    If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearVerbose Then
                                        '.Name is not a good property to report after user selection
                                        Dim lResult As Integer = MsgBox("Clear all records in " & pFC.AliasName & "?",
                                                                        MsgBoxStyle.OkCancel)
                                        If Not lResult = MsgBoxResult.Ok Then
                                            iReturn = 1
                                            Return iReturn
                                        End If
                                    End If
                                    pTable = CType(pFLayer.FeatureClass, ESRI.ArcGIS.Geodatabase.ITable)
                                    pUtils.RemoveAllRecords(pApProgMgr.pApp, pTable, pWorkspace)
                                End If
                            End If
                        End If
                    ElseIf oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppendVerbose Then
                        pFLayer = pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, oApLayer.Name, "")
                        If pFLayer IsNot Nothing Then
                            If pFLayer.Valid Then
                                Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFLayer.FeatureClass
                                If pFC IsNot Nothing Then
                                    If MsgBox("Append records to " & pFC.AliasName & "?",
                                                       MsgBoxStyle.OkCancel) <> MsgBoxResult.Ok Then
                                        iReturn = 1
                                        Return iReturn
                                    End If
                                End If
                            End If
                        End If
                    End If
                ' An existing shapefile under E_CannotExist is reported and -10 is returned.
                Case ApLayer.ApLayerCreation.E_CannotExist
                    If pDataset IsNot Nothing Then
                        ShowMsg(pDataset.Name & " already exists for Layer " &
                                  oApLayer.TagName & " (" & sName1 & ")." & vbCrLf & "Select a different name before continuing.",
                                  MsgBoxStyle.OkOnly, sTitle, False, -1L)
                        iReturn = -10
                    End If
            End Select
        Catch ex As Exception
            ShowMsg("OutputShapeFileMgr,1720 " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
            iReturn = 10
        End Try
        Return iReturn
    End Function


    ''' <summary>
    ''' Finds a layer node whose attribute TagNameField (TagName by default) equals TagNameValue and
    ''' builds an ApLayer from it. A path containing the root node name is used unchanged; anything
    ''' else is taken as a config node name and expanded. "HydroConfig", for example, becomes
    ''' K_RootNodeName/HydroConfig/K_TemplateView/K_LayersNode/K_LayerNode. Returns Nothing when no
    ''' node matches or on error, which is logged.
    ''' </summary>
    Public Function GetApLayerByTagName(ByVal TagNameValue As String,
                                        Optional ByVal TagNameField As String = "",
                                        Optional ByVal NodePathName As String = "") As ApLayer
        Dim xmlNode As Xml.XmlNode
        Dim oLayer As ApLayer = Nothing
        Dim sNodeName As String
        Try
            If TagNameField = "" Then
                TagNameField = ApConfigWork.K_TagName
            End If
            sNodeName = NodePathName
            If InStr(sNodeName, ApConfigWork.K_RootNodeName) > 0 Then
                sNodeName = sNodeName
            Else
                sNodeName = ApConfigWork.K_RootNodeName &
                            "/" & sNodeName &
                            "/" & ApConfigWork.K_TemplateView & "/" &
                                  ApConfigWork.K_LayersNode & "/" &
                                  ApConfigWork.K_LayerNode
            End If
            oLayer = Nothing
            xmlNode = pApProgMgr.XMLMgr.GetNodeByAttributeValue(sNodeName,
                                 TagNameField,
                                 TagNameValue)
            If xmlNode IsNot Nothing Then
                oLayer = pApProgMgr.GetApLayer(xmlNode, "TagName")
            Else
                oLayer = Nothing
            End If
        Catch ex As Exception
            write2Log("GetApLayerByTagName,-1768 " & ex.Message, False)
        End Try
        Return oLayer
    End Function
    ''' <summary>
    ''' Splits an output text into dataset and name when it has exactly two parts: "Map2\Streams"
    ''' gives sTargetDataset "Map2" and sName "Streams", while more than two parts or a single part
    ''' return False and leave the ByRef values unchanged. The '/' split is tried only when the '\'
    ''' split reports 0 parts.
    ''' </summary>
    Private Function HasAlternateTargetDataset(sFullPath As String,
                                             ByRef sName As String,
                                             ByRef sTargetDataset As String) As Boolean
        Dim ars() As String = Nothing
        Dim l As Integer
        Dim bFound As Boolean = False
        Try
            l = pApProgMgr.pUtilsSup.StringParser(sFullPath, "\", ars)
            If l > 2 Then
                bFound = False
                Exit Try
            ElseIf l = 0 Then
                l = pApProgMgr.pUtilsSup.StringParser(sFullPath, "/", ars)
                If l > 2 Then
                    bFound = False
                    Exit Try
                End If
            End If
            If l = 1 Then
                bFound = False
            ElseIf l = 2 Then
                bFound = True
                sName = ars(1)
                sTargetDataset = ars(0)
            End If
        Catch ex As Exception
            bFound = False
        End Try
        Return bFound
    End Function
    ''' <summary>
    ''' Collects combo boxes named CBOAPINPUT&lt;n&gt; and text boxes named TXTAPOUTPUT&lt;n&gt;
    ''' (prefix compared in upper case) and adds them to CboInputs and TxtOutputs in order of n,
    ''' which makes list index i match layer i in FillStandardControls. Numbering must run from 1
    ''' without gaps: with cboApInput1 and cboApInput3, key "2" is missing and the lookup throws,
    ''' leaving the list partly filled. Controls are appended to whatever the lists already hold.
    ''' </summary>
    Public Function MakeControlArray(ByVal pForm As ApForm) As Boolean
        Dim c As Control
        Dim colIn, colOut As Collection
        Dim iStart As Long = Date.Now.Ticks
        Dim i As Integer
        Dim iN1 As Integer = 0
        Dim iN2 As Integer = 0
        Dim iNum As Integer
        Try
            Dim ar1 As System.Collections.ArrayList = GetFormControls(pForm)
            Dim iDeductorIn As Integer = Len("CBOAPINPUT")
            Dim iDeductorOut As Integer = Len("TXTAPOUTPUT")
            colIn = New Collection
            colOut = New Collection
            For Each c In ar1
                If TypeOf (c) Is ComboBox Then
                    If UCase(c.Name).StartsWith("CBOAPINPUT") Then
                        iN1 = iN1 + 1
                        ' The suffix after the prefix becomes the collection key, so a non-numeric
                        ' suffix or a repeated number throws and is reported by the handler below.
                        iNum = c.Name.Substring(iDeductorIn, Len(c.Name) - iDeductorIn)
                        colIn.Add(c, CStr(iNum))
                    End If
                ElseIf TypeOf (c) Is TextBox Then
                    If UCase(c.Name).StartsWith("TXTAPOUTPUT") Then
                        iN2 = iN2 + 1
                        iNum = c.Name.Substring(iDeductorOut, Len(c.Name) - iDeductorOut)
                        colOut.Add(c, CStr(iNum))
                    End If
                End If
            Next
            If colIn.Count > 0 Then
                For i = 1 To iN1
                    c = colIn(CStr(i))
                    pForm.CboInputs.Add(c)
                Next
            End If
            If colOut.Count > 0 Then
                For i = 1 To iN2
                    c = colOut(CStr(i))
                    pForm.TxtOutputs.Add(c)
                Next
            End If
        Catch ex As Exception
            ShowMsg("ApInputProcessor.MakeControlArray: " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        Finally
            If (ProgDebugLevel And 1) = 1 Then
                write2Log("ApInputProcessor.MakeControlArray: " &
                          "nInputs=" & pForm.CboInputs.Count &
                          ", nOutputs=" & pForm.TxtOutputs.Count, False, iStart)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the first control from GetFormControls whose name equals sName, after trimming and
    ''' ignoring case, or Nothing when none matches or the search fails.
    ''' </summary>
    Public Shared Function GetControlByName(ByVal oForm As Form,
                                                     ByVal sName As String) As Control
        Dim ctl As Control
        Dim ctlOut As Control = Nothing
        sName = UCase(Trim(sName))
        Dim ar1 As ArrayList
        Try
            ar1 = GetFormControls(oForm)
            For Each ctl In ar1
                If UCase(ctl.Name) = sName Then
                    ctlOut = ctl
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        Return ctlOut
    End Function
End Class
End Namespace
