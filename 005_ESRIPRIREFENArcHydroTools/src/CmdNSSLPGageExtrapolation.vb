' Adds an ArcMap command that, for each chosen watershed polygon, picks the intersecting GSPOLY
' polygon whose area is closest to the watershed's own and has a fully populated gage behind it.
' It then writes adjusted R and Q values for six return periods onto the watershed. OnCreate
' enables the command only inside ArcMap. OnClick loads the Arc Hydro XML configuration, calls
' FindLayersR to declare and resolve the Watershed, GSPOLY and STREAMGAGES layers with their
' fields, and on success hands them to NssLPGageExtr. NssLPGageExtr reads optional tuning
' parameters, checks fields, and edits every watershed inside one edit operation. It ends by
' selecting the matched gages and offering a text report, while BufferPoly shrinks each watershed
' before the spatial search.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Editor

Imports ESRI.ArcGIS.DatasourcesRaster
Imports System.IO
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Systemui


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

<Guid("417bd6f4-4e6d-436a-842c-6c60e37fb816"), _
ClassInterface(ClassInterfaceType.None), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdNSSLPGageExtrapolation")> _
Public Class CmdNSSLPGageExtrapolation
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' OnClick sets the document and focus map on every click, and NssLPGageExtr uses m_pMap to
    ''' draw debug graphics and to re-apply selections.
    ''' </summary>
    Public m_pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Public m_pMap As ESRI.ArcGIS.Carto.IMap
    Public m_pEditor As ESRI.ArcGIS.Editor.IEditor
    ''' <summary>
    ''' FindLayersR declares a local variable with this same name, so that method does not assign
    ''' this field.
    ''' </summary>
    Public m_pProgmgr As ApFramework.ApProgworkMgr
    Private m_sHelpTopic As String
    Public K_FUNCTIONNAME As String

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration calls this, and it adds the class to the ArcMap commands component category
    ''' under the registry key built below.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' The doubled braces in the format string are escapes for literal braces, so the key ends in
    ''' "CLSID\{guid}" with the type's GUID inside the braces.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' This mirrors ArcGISCategoryRegistration and removes the class from the same component
    ''' category when COM unregistration runs.
    ''' </summary>
    Private shared Sub ArcGISCategoryUnregistration( ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    ' A creatable COM class must have a Guid attribute to specify an explicit 
    ' GUID, a ClassInterface attribute in order to explicitly state that no 
    ' IClassInterface will be generated for the class and a ProgId attribute to 
    ' supply a version-independent ProgId.

    Public Const ClassId As String = "417bd6f4-4e6d-436a-842c-6c60e37fb816"
    Public Const InterfaceId As String = "41bffa86-d055-44b0-8747-8099f9670f39"
    Public Const EventsId As String = "176a47e7-f6f6-4a5b-8914-e2a33df5c9aa"

    ''' <summary>
    ''' OnCreate sets this from the hook, and OnClick reads its Document, so a click depends on
    ''' OnCreate having received a non-null hook.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication

    ''' <summary>
    ''' The constructor fills the BaseCommand properties that ArcMap shows in the customize dialog
    ''' and on the toolbar: category, caption, status message and tooltip.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            'Add a caption for the new command to be displayed on the toolbar
            m_category = "Arc Hydro Tools"
            m_caption = "LP Gage Extrapolation"
            m_message = m_caption
            m_toolTip = "Log Pearson Gage Extrapolation"

            ' The name comes from the runtime type, so it stays equal to the class name if the
            ' class is renamed.
            m_name = Me.GetType.Name


        Catch ex As Exception
            ' A failure here is only written to the trace listeners, and the command object is
            ' still created.
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The command is enabled only when the hook is an ArcMap application. A null hook leaves both
    ''' m_application and the enabled state untouched.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook

            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The click runs in this order: check that the framework is loaded, load the configuration
    ''' once, resolve the layers, then process. Any exception is shown in a message box titled with
    ''' the caption.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try

            ' Reading the focus map at click time means a map that became active since the last
            ' click is the one used.
            m_pMxDoc = m_application.Document
            m_pMap = m_pMxDoc.FocusMap

            ' If the framework is not loaded, the command exits here without a message. XMLLoaded
            ' keeps initConfig from re-reading the configuration file on later clicks.
            If ApHydro.ApConfig.ApFrameworkLoaded(m_application, False, (MyBase.GetType.ToString)) Then
                If Not ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ApHydro.ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If
            Else
                Exit Sub
            End If
            ' Only bit 2 of the debug level turns on this log line; for example, level 3 logs and
            ' level 1 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApHydro.ApConfig.Write2Log((MyBase.GetType.ToString) & " first time chking XMLFILE is loaded=" & ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            End If

            Dim cApLayers As ApFramework.ApLayers
            Dim sMsg As String
            ' FindLayersR returns 0 when all layers are resolved. Code 1 ends the click quietly,
            ' and any other code, including 2 from FindLayersR's own exception handler, shows the
            ' message it returned.
            Select Case Me.FindLayersR(cApLayers, sMsg)
                Case 1
                    Exit Sub
                Case 0 '所有找到
                    Dim bVal As Boolean
                    ' NssLPGageExtr reports its own outcome to the user through message boxes and
                    ' the optional report.
                    bVal = NssLPGageExtr(cApLayers)
                Case Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
            End Select

        Catch ex As Exception
            MsgBox(ex.Message, , m_caption)
        End Try
    End Sub
    ''' <summary>
    ''' Builds or fetches the ApLayers description of the three inputs and declares the fields each
    ''' must have or may receive. It then lets ApConfig.FindApLayers bind them to map layers. Both
    ''' arguments are outputs, and the return value is FindApLayers' code, or 2 if an exception
    ''' occurs.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApFramework.ApLayers, ByRef sMsg As String) As Integer

        Dim nRet As Integer = 0
        Dim cApLayer As ApFramework.ApLayer
        Dim cApField As ApFramework.ApField
        Dim cApFields As ApFramework.ApFields
        Dim iUseCustForm As Integer = 0
        Try
            Dim m_pProgmgr As ApFramework.ApProgworkMgr = ApFramework.ApConfigWork.apProgMgr
            Dim sCaption As String = m_caption
            Dim sHelpFile As String = ApHydro.ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sContext As String = m_caption
            Dim pEnvFrm As ApFramework.ApForm
            Dim iVerify As Integer = 0
            ' These layout values (one column, gap, minimum widths, character-width factor) and
            ' iUseCustForm = 0, which leaves pEnvFrm as Nothing, are passed straight through to
            ' FindApLayers.
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            ' The six return periods drive every field name in this class; index 3, for example,
            ' yields "R25_mod" and "Q25_mod" on the watershed and "R25" on the gage layer.
            Dim nFrequencyFlow As String() = New String() {"2", "5", "10", "25", "50", "100"}
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim sFieldName As String

            Dim cLayerFields As ApFramework.ApFields

            If iUseCustForm = 0 Then
                pEnvFrm = Nothing
            End If
            ' When the configuration supplies no LP gage layer set, the default set of Watershed,
            ' GSPOLY and STREAMGAGES is built here, all as optional inputs.
            cApLayers = ApConfigAHT.GetLPGageLayers
            If cApLayers Is Nothing Then
                cApLayers = New ApFramework.ApLayers
                cApLayer = cApLayers.Create("Watershed", True, ApFramework.ApLayer.ApLayerType.FeatureClass, ApFramework.ApLayer.ApLayerCreation.ForInputOptional, Nothing, esriGeometryType.esriGeometryPolygon)
                cLayerFields = cApLayer.Fields
                ' Each period adds two optional double outputs with 14 digits and 4 decimals to
                ' the watershed, so the loop declares 12 fields in all.
                For fnr As Integer = 0 To 5
                    sFieldName = "R" & nFrequencyFlow(fnr) & "_mod"
                    cApField = cLayerFields.Create(sFieldName, ApFramework.ApField.ApFieldMustExist.ForCreateOptional, esriFieldType.esriFieldTypeDouble, sFieldName, sFieldName, 14, 4)
                    cLayerFields.Add(cApField, cApField.TagName)

                    sFieldName = "Q" & nFrequencyFlow(fnr) & "_mod"
                    cApField = cLayerFields.Create(sFieldName, ApFramework.ApField.ApFieldMustExist.ForCreateOptional, esriFieldType.esriFieldTypeDouble, sFieldName, sFieldName, 14, 4)
                    cLayerFields.Add(cApField, cApField.TagName)
                Next

                ' STA_NUM on the watershed is the target into which NssLPGageExtr copies the
                ' matched gage's station number.
                sFieldName = "STA_NUM"
                cApField = cLayerFields.Create(sFieldName, ApFramework.ApField.ApFieldMustExist.ForCreateOptional, esriFieldType.esriFieldTypeInteger, sFieldName, sFieldName, 14, 0, sFieldName)
                '                                               sName, sAcronym, sDdname, sAliasname, iDigits, iDecimals, sDefaultvaluename, 
                cLayerFields.Add(cApField, cApField.TagName)

                cApLayer.Fields = cLayerFields
                cApLayers.Add(cApLayer, cApLayer.TagName)

                ' GSPOLY gets no field declarations; NssLPGageExtr checks its key field itself
                ' before editing.
                cApLayer = cApLayers.Create("GSPOLY", True, ApFramework.ApLayer.ApLayerType.FeatureClass, ApFramework.ApLayer.ApLayerCreation.ForInputOptional, Nothing, esriGeometryType.esriGeometryPolygon)
                cApLayers.Add(cApLayer, cApLayer.TagName)

                'Add gage to the app list
                cApLayer = cApLayers.Create("STREAMGAGES", True, ApFramework.ApLayer.ApLayerType.FeatureClass, ApFramework.ApLayer.ApLayerCreation.ForInputOptional, Nothing, esriGeometryType.esriGeometryPoint)
                cApLayers.Add(cApLayer, cApLayer.TagName)
            Else
                ' In a configured set, every layer is forced to be an input, and the Watershed
                ' entry then receives the same output field declarations as in the default branch.
                For Each cApLayer In cApLayers.Values
                    cApLayer.ForInput = True
                Next
                cApLayer = cApLayers.GetApLayerByTagName("Watershed")

                cLayerFields = cApLayer.Fields
                For fnr As Integer = 0 To 5
                    sFieldName = "R" & nFrequencyFlow(fnr) & "_mod"
                    cApField = cLayerFields.Create(sFieldName, ApFramework.ApField.ApFieldMustExist.ForCreateOptional, esriFieldType.esriFieldTypeDouble, sFieldName, sFieldName, 14, 4)
                    cLayerFields.Add(cApField, cApField.TagName)

                    sFieldName = "Q" & nFrequencyFlow(fnr) & "_mod"
                    cApField = cLayerFields.Create(sFieldName, ApFramework.ApField.ApFieldMustExist.ForCreateOptional, esriFieldType.esriFieldTypeDouble, sFieldName, sFieldName, 14, 4)
                    cLayerFields.Add(cApField, cApField.TagName)
                Next

                sFieldName = "STA_NUM"
                cApField = cLayerFields.Create(sFieldName, ApFramework.ApField.ApFieldMustExist.ForCreateOptional, esriFieldType.esriFieldTypeInteger, sFieldName, sFieldName, 14, 0, sFieldName)
                '                                               sName, sAcronym, sDdname, sAliasname, iDigits, iDecimals, sDefaultvaluename, 
                cLayerFields.Add(cApField, cApField.TagName)
                cApLayer.Fields = cLayerFields
            End If

            ' In both branches, the gage layer is declared with STA_NUM, DA and R2 through R100.
            ' These are exactly the attributes that NssLPGageExtr reads from a matched gage row.
            cApLayer = cApLayers.GetApLayerByTagName("STREAMGAGES")
            cLayerFields = cApLayer.Fields
            sFieldName = "STA_NUM"
            cApField = cLayerFields.Create(sFieldName, ApFramework.ApField.ApFieldMustExist.ForUse, esriFieldType.esriFieldTypeInteger, sFieldName, sFieldName, 14, 0, sFieldName)
            '                                               sName, sAcronym, sDdname, sAliasname, iDigits, iDecimals, sDefaultvaluename, 
            cLayerFields.Add(cApField, cApField.TagName)

            sFieldName = "DA"
            cApField = cLayerFields.Create(sFieldName, ApFramework.ApField.ApFieldMustExist.ForInput, esriFieldType.esriFieldTypeDouble, sFieldName, sFieldName, 14, 4, sFieldName)
            '                                               sName, sAcronym, sDdname, sAliasname, iDigits, iDecimals, sDefaultvaluename, 
            cLayerFields.Add(cApField, cApField.TagName)

            For fnr As Integer = 0 To 5
                sFieldName = "R" & nFrequencyFlow(fnr)
                cApField = cLayerFields.Create(sFieldName, ApFramework.ApField.ApFieldMustExist.ForInput, esriFieldType.esriFieldTypeDouble, sFieldName, sFieldName, 14, 4)
                cLayerFields.Add(cApField, cApField.TagName)
            Next

            cApLayer.Fields = cLayerFields

            ' FindApLayers resolves the declarations against the configuration node for
            ' ArcHydroTools.xml. Its return code and message go back to OnClick unchanged.
            nRet = ApHydro.ApConfig.FindApLayers(cApLayers, ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, sCaption, sHelpFile, sContext, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pEnvFrm, 1)

        Catch ex As Exception
            ' Mapping exceptions to 2 makes OnClick show the message, because only 0 and 1 are
            ' handled without one.
            nRet = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return nRet
    End Function
    ''' <summary>
    ''' Does the extrapolation on the resolved layers. Every early exit sets bReturn to False and
    ''' jumps to errout, so the Finally block always ends the edit session and restores the
    ''' selections.
    ''' </summary>
    Private Function NssLPGageExtr(ByRef cApLayers As ApFramework.ApLayers) As Boolean
        Dim bExtractEnv As Boolean
        Dim bReturn As Boolean
        Dim sMsg As String = ""

        Dim pOutFClass As IFeatureClass
        Dim pWatershedFClass As IFeatureClass
        Dim pGsPolyFClass As IFeatureClass
        Dim pGageFClass As IFeatureClass

        Dim pStreamGagesFLayer As IFeatureLayer
        Dim pWatershedFLayer As IFeatureLayer

        Dim pStreamGagesSelSet As ISelectionSet
        Dim pWatershedSelSet As ISelectionSet

        Dim pOutFeatCursor As IFeatureCursor

        Dim pMxApp As IMxApplication
        Dim pWorkspaceEdit As IWorkspaceEdit
        Dim sStatus As String
        Dim cApLayer As ApFramework.ApLayer
        Dim nNum As Integer
        Dim sMessage As String
        Dim sReport As String
        Dim cDCon As ApFramework.dCollection

        ' Area tolerance as a fraction: a GSPOLY polygon qualifies only if its area lies between
        ' dA*(1-m_nArea) and dA*(1+m_nArea), where dA is the watershed's geometric area.
        Dim m_nArea As Single

        Try
            Dim nFrequencyFlow As String() = New String() {"2", "5", "10", "25", "50", "100"}
            Dim sNewPropName As String
            Dim dTmp As Double
            Dim pMxDoc As IMxDocument
            Dim pFeatureLayer As IFeatureLayer

            Dim pFeatureClass As IFeatureClass

            ' default value is .5, exclude any waterway polygon with area less/larger .5 times of 
            ' its corresponding watershed 
            ' 0.5 m_nArea = 50 %
            m_nArea = 0.5

            Dim sWshKeyfrom, sGagekeyfrom As String

            ' WSHID is the default key read from GSPOLY, and STA_NUM is the default gage field it
            ' is compared with. KEYFROM and KEYTO in the parameters replace them.
            sWshKeyfrom = "WSHID"
            sGagekeyfrom = "STA_NUM"

            ' The parameter string is split on ";" into "name=value" pairs, for example
            ' "AREAFRACTION=0.3;KEYFROM=PNTID;KEYTO=STA_NUM". An empty string keeps all the
            ' defaults.
            sNewPropName = ApConfigWork.pApProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "LPGAGEEXTR_PARAMS", "", "")

            If Trim(sNewPropName) <> "" Then
                cApLayer = New ApFramework.ApLayer
                cDCon = cApLayer.GetAdditionalParams(sNewPropName, ";", "=", False)

                If Not cDCon Is Nothing Then
                    sNewPropName = cDCon.GetValueString("AREAFRACTION", "")
                    If IsNumeric(sNewPropName) Then
                        ' The fraction is accepted only when it is strictly between 0 and 10. A
                        ' value of 0.3 gives a window of 0.7 to 1.3 times dA, while 2 gives a
                        ' negative lower bound, so only the upper bound of 3 times dA limits
                        ' matches.
                        If CDbl(sNewPropName) > 0 And CDbl(sNewPropName) < 10 Then
                            m_nArea = CSng(sNewPropName)
                        End If
                    End If
                    sNewPropName = cDCon.GetValueString("KEYFROM", "")
                    If Trim(sNewPropName) <> "" Then
                        sWshKeyfrom = sNewPropName
                    End If
                    sNewPropName = cDCon.GetValueString("KEYTO", "")
                    If Trim(sNewPropName) <> "" Then
                        sGagekeyfrom = sNewPropName
                    End If
                End If
            End If


            Dim sWatershedID As String

            ' Each layer must be valid. The tag then decides which feature class variable it
            ' fills, and UpdateFieldsIndex maps the declared fields onto column indexes in that
            ' table.
            For Each cApLayer In cApLayers.Values
                If Not CType(cApLayer.pLayer, IFeatureLayer).Valid Then
                    MsgBox(cApLayer.Name & " layer is not valid.", 0, m_caption)
                    bReturn = False
                    GoTo errout
                Else
                    Select Case UCase(cApLayer.TagName)
                        Case UCase("Watershed")
                            pWatershedFLayer = cApLayer.pLayer
                            pWatershedFClass = pWatershedFLayer.FeatureClass
                            cApLayer.Fields.UpdateFieldsIndex(CType(pWatershedFClass, ITable))
                        Case UCase("GSPOLY")
                            pGsPolyFClass = CType(cApLayer.pLayer, IFeatureLayer).FeatureClass
                            cApLayer.Fields.UpdateFieldsIndex(CType(pGsPolyFClass, ITable))
                        Case UCase("STREAMGAGES")
                            pStreamGagesFLayer = cApLayer.pLayer
                            pGageFClass = pStreamGagesFLayer.FeatureClass
                            cApLayer.Fields.UpdateFieldsIndex(CType(pGageFClass, ITable))

                            ' The gage selection captured here is what the Finally block
                            ' re-applies if no gage ends up matched.
                            pStreamGagesSelSet = CType(pStreamGagesFLayer, IFeatureSelection).SelectionSet
                    End Select
                End If
            Next

            Dim nNumb As Integer
            ' UBound of the six-element array is 5, so the loops below run over indexes 0 to 5.
            nNumb = UBound(nFrequencyFlow)

            ' All required fields are checked before editing starts: R<n> on the gages, and Q<n>,
            ' R<n>_mod and Q<n>_mod on the watershed. The first missing field stops the run with a
            ' message and no edits.
            For nNum = 0 To nNumb
                sWatershedID = Trim(nFrequencyFlow(nNum))

                sMessage = "R" & sWatershedID
                If pGageFClass.Fields.FindField(sMessage) < 0 Then
                    MsgBox(sMessage & " field does not exist in " & pGageFClass.AliasName & ".", 0, m_caption)
                    bReturn = False
                    GoTo errout
                End If


                sMessage = "Q" & sWatershedID
                If pWatershedFClass.Fields.FindField(sMessage) < 0 Then
                    MsgBox(sMessage & " field does not exist in " & pWatershedFClass.AliasName & ".", 0, m_caption)
                    bReturn = False
                    GoTo errout
                End If

                sMessage = "R" & sWatershedID & "_mod"
                If pWatershedFClass.Fields.FindField(sMessage) < 0 Then
                    MsgBox(sMessage & " field does not exist in " & pWatershedFClass.AliasName & ".", 0, m_caption)
                    bReturn = False
                    GoTo errout
                End If


                sMessage = "Q" & sWatershedID & "_mod"
                If pWatershedFClass.Fields.FindField(sMessage) < 0 Then
                    MsgBox(sMessage & " field does not exist in " & pWatershedFClass.AliasName & ".", 0, m_caption)
                    bReturn = False
                    GoTo errout
                End If
            Next
            ' At least one area field must exist. The per-feature read below tries C_AREA2MI first
            ' and falls back to AREA2MI.
            sMessage = "AREA2MI"
            If pWatershedFClass.Fields.FindField(sMessage) < 0 Then
                sMessage = "C_AREA2MI"
                If pWatershedFClass.Fields.FindField(sMessage) < 0 Then
                    MsgBox("AREA2MI (or C_AREA2MI) field does not exist in " & pWatershedFClass.AliasName & ".", 0, m_caption)
                    bReturn = False
                    GoTo errout
                End If
            End If

            ' GSPOLY must carry the configured key field or PNTID, which matches the fallback used
            ' when key values are read per feature.
            sMessage = sWshKeyfrom
            If pGsPolyFClass.Fields.FindField(sMessage) < 0 Then
                sMessage = "PNTID"
                If pGsPolyFClass.Fields.FindField(sMessage) < 0 Then
                    MsgBox(sWshKeyfrom & " field does not exist in " & pGsPolyFClass.AliasName & ".", 0, m_caption)
                    bReturn = False
                    GoTo errout
                End If
            End If

            ' I.For all waterway polygons, we need to know drainage area corresponding to each gage 
            ' retrieved by the "LPGage2PolyNSS" command.
            pWatershedSelSet = CType(pWatershedFLayer, IFeatureSelection).SelectionSet
            Dim nFeatures As Long
            Dim pQueryFilter As IQueryFilter
            Dim pTargetFeature As IFeature
            Dim pGsFeature As IFeature

            ' Selected watersheds are processed when there are any. Otherwise the user is asked
            ' whether to process the whole class, and an empty class ends the run.
            nFeatures = pWatershedSelSet.Count
            If nFeatures = 0 Then
                nFeatures = pWatershedFClass.FeatureCount(Nothing)
                sMessage = pWatershedFClass.AliasName

                If nFeatures > 0 Then
                    If MsgBox("There are no selected features in the " & sMessage & " layer. " & vbCrLf & _
                      "    OK - Process all features in the input in the " & sMessage & " layer" & vbCrLf & _
                      "    Cancel - Exit", MsgBoxStyle.OkCancel, m_caption) = MsgBoxResult.Ok Then
                        ' A non-recycling cursor gives each feature its own object, which is
                        ' required because features are changed and stored while the cursor keeps
                        ' advancing.
                        pOutFeatCursor = pWatershedFClass.Search(Nothing, False)
                    Else
                        bReturn = False
                        GoTo errout
                    End If
                Else
                    MsgBox("There are no features in the " & sMessage & " layer.", 0, m_caption)
                    bReturn = False
                    GoTo errout
                End If
            Else
                ' The search returns the cursor through its ByRef argument, and it covers only the
                ' selected watershed rows.
                pWatershedSelSet.Search(Nothing, False, pOutFeatCursor)
            End If

            If nFeatures = 0 Then
                bReturn = False
                GoTo errout
            End If
            ' Set workspace
            Dim pDataset As IDataset
            ' Edits are made in the watershed's workspace, so all watershed updates belong to this
            ' one edit session.
            pDataset = pWatershedFClass

            pWorkspaceEdit = CType(pDataset.Workspace, IWorkspaceEdit)


            ApConfigWork.pApUtilsGen.Try2RegisterAsVersioned(pDataset, True)

            ' Begin an edit operation.
            pWorkspaceEdit.StartEditing(False)


            ' All watershed updates share a single edit operation, and StartEditing(False) means
            ' there is no undo/redo stack. Because bExtractEnv becomes True here, an early jump to
            ' errout after this point still saves features already stored; only an exception
            ' discards them.
            pWorkspaceEdit.StartEditOperation()
            bExtractEnv = True
            ' 1. Loop through waterway polygons from the list to process each by one
            pTargetFeature = pOutFeatCursor.NextFeature
            Dim nCt As Long
            Dim pWaterwayArea As IArea, pLPGagesArea As IArea
            Dim pWshPolygon As IPolygon
            Dim dAreaMaxDiff As Double
            Dim pTargetPolygon As IPolygon
            Dim dWshArea As Double
            Dim pFClass As IFeatureClass

            Dim dA As Double
            ' This value starts dGsArea and dAreaMaxDiff very large, and they are reset to it for
            ' each watershed, so the first qualifying candidate always becomes the best one.
            Dim dGsArea As Double = 1.345783609625E+15
            Dim pSpatialFilter As ISpatialFilter
            '
            nCt = 0
            dAreaMaxDiff = 9.9999999999E+09
            ' For each watershed, the steps are: read its attribute area, search intersecting
            ' GSPOLY polygons, pick the best, look up its gage, write the six R_mod and Q_mod
            ' values plus STA_NUM, and add a report line.
            Do While Not (pTargetFeature Is Nothing)
                nCt = nCt + 1
                sStatus = "Processing " & nCt & " of " & nFeatures & " [oid=" & pTargetFeature.OID & "]" & " Layer=" & pWatershedFClass.AliasName

                pWshPolygon = pTargetFeature.Shape

                ' A watershed with an empty shape is skipped without a report line, but the status
                ' message is still updated.
                If Not pWshPolygon.IsEmpty Then
                    ' retrieve drainage area. The drainage area is stored 
                    ' either within GSPOLY or its attached gage's data row.

                    pWaterwayArea = pWshPolygon
                    pGsFeature = Nothing
                    ' dA is the geometric area in map units and is used for matching against
                    ' GSPOLY areas. dWshArea is the attribute area, used only in the ratio against
                    ' the gage's DA.
                    dA = pWaterwayArea.Area

                    '(1) looking for waterway polygon area
                    dWshArea = -1
                    sMessage = ApConfigWork.pApProgMgr.pUtils.GetValue(pTargetFeature, "C_AREA2MI")
                    If IsNumeric(sMessage) Then
                        dWshArea = CDbl(sMessage)
                    Else
                        sMessage = ApConfigWork.pApProgMgr.pUtils.GetValue(pTargetFeature, "AREA2MI")
                        If IsNumeric(sMessage) Then
                            dWshArea = CDbl(sMessage)
                        End If
                    End If
                    ' A missing or non-positive attribute area adds a report line, and the
                    ' watershed then gets no matching and no values.
                    If dWshArea <= 0 Then
                        If sReport = "" Then
                            sReport = "WSH OID=" & pTargetFeature.OID & ": C_AREA2MI or AREA2MI field is not populated."
                        Else
                            sReport = sReport & vbCrLf & "WSH OID=" & pTargetFeature.OID & ": C_AREA2MI or AREA2MI field is not populated."
                        End If
                    End If
                    If dWshArea > 0 Then
                        dAreaMaxDiff = 1.345783609625E+15
                        dGsArea = 1.345783609625E+15
                        '(2)looking for drainage area from GSPOLY layer

                        pSpatialFilter = New SpatialFilter
                        ' The watershed is shrunk inward by one hundredth of the square root of
                        ' its area; for example, dA = 1,000,000 gives a buffer of -10. Polygons
                        ' that only touch its border then do not intersect it, and a failed buffer
                        ' falls back to the original polygon.
                        pTargetPolygon = BufferPoly(pWshPolygon, -1 * (dA ^ 0.5) / 100)

                        If pTargetPolygon Is Nothing Then
                            pTargetPolygon = pWshPolygon
                        End If

                        ' In debug mode, the search polygon is drawn on the map as a graphic so
                        ' the search extent can be inspected.
                        If ApConfigWork.pApProgMgr.GetProgDebug("", "") > 0 Then
                            ApConfigWork.pApProgMgr.pUtils.AddGraphicPolygon(pTargetPolygon, ApConfigWork.pApProgMgr.pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "poly", False, 0, False)
                        End If

                        pSpatialFilter.Geometry = pTargetPolygon
                        pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        pSpatialFilter.GeometryField = pGsPolyFClass.ShapeFieldName

                        Dim pDFeat As IFeature
                        Dim pGsPolyFeatCursor As IFeatureCursor
                        Dim sKeyValue As String
                        ' The candidate loop keeps the GSPOLY feature with the smallest |area -
                        ' dA| that is inside the tolerance window and has a gage with DA and all
                        ' six R values filled in.
                        pGsPolyFeatCursor = pGsPolyFClass.Search(pSpatialFilter, False)
                        pDFeat = pGsPolyFeatCursor.NextFeature

                        Dim pTmpGsPolygon As IPolygon
                        Do While Not (pDFeat Is Nothing)
                            pTmpGsPolygon = pDFeat.Shape

                            If Not pTmpGsPolygon.IsEmpty Then
                                ' retrieve drainage area. The drainage area is stored 
                                ' either within GSPOLY or its attached gage's data row.

                                pLPGagesArea = pTmpGsPolygon

                                dTmp = pLPGagesArea.Area
                                ' Worked example: with dA = 100 and m_nArea = 0.5, areas from 50
                                ' to 150 qualify, and a candidate of 80 (difference 20) wins over
                                ' one of 130 (difference 30).
                                If dTmp >= dA * (1 - m_nArea) And dTmp <= dA * (1 + m_nArea) Then
                                    If dAreaMaxDiff > Math.Abs(dTmp - dA) Then
                                        If ApConfigWork.pApProgMgr.GetProgDebug("", "") = 1 Then
                                            ApConfigWork.pApProgMgr.pUtils.AddGraphicPolygon(pDFeat.Shape, m_pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "poly", False, 0, False)
                                        End If
                                        ' The key is read from the configured field and then from
                                        ' PNTID. A candidate with neither populated stops the
                                        ' entire run, not just this watershed.
                                        sKeyValue = ApConfigWork.pApProgMgr.pUtils.GetValue(pDFeat, sWshKeyfrom)
                                        If sKeyValue = "" Then
                                            sKeyValue = ApConfigWork.pApProgMgr.pUtils.GetValue(pDFeat, "PNTID")
                                        End If
                                        If sKeyValue = "" Then
                                            MsgBox("Field " & sWshKeyfrom & " is not populated for feature with OID = " & pDFeat.OID & " in " & pGsPolyFClass.AliasName & ".", 0, m_caption)
                                            bReturn = False
                                            GoTo errout
                                        End If
                                        pQueryFilter = New QueryFilter
                                        ' The clause is built with the key inserted unquoted, for
                                        ' example "STA_NUM=123 AND (Not (DA is null) ) AND (NOT
                                        ' (R2 is null)) ... AND (NOT (R100 is null))". A candidate
                                        ' only counts if such a gage row exists.
                                        sWatershedID = sGagekeyfrom & "=" & sKeyValue & " AND (Not (DA is null) ) "
                                        For nNum = 0 To nNumb
                                            sWatershedID = sWatershedID & " AND (NOT (R" & nFrequencyFlow(nNum) & " is null))"
                                        Next
                                        pQueryFilter.WhereClause = sWatershedID
                                        Dim pOutFeatCursor1 As ICursor
                                        Dim pGageRow As IRow
                                        ' (3)gage point

                                        pOutFeatCursor1 = pGageFClass.Search(pQueryFilter, False)

                                        pGageRow = pOutFeatCursor1.NextRow

                                        ' The best difference, area and feature are updated only
                                        ' here, so a closer polygon without a complete gage never
                                        ' replaces a farther one that has one.
                                        If Not pGageRow Is Nothing Then
                                            dAreaMaxDiff = Math.Abs(dTmp - dA)
                                            dGsArea = dTmp
                                            pGsFeature = pDFeat
                                        End If
                                        ' Each per-candidate cursor is released at once so that
                                        ' COM cursors do not pile up while the loop runs.
                                        Marshal.ReleaseComObject(pOutFeatCursor1)
                                    End If
                                End If
                            End If
                            pDFeat = pGsPolyFeatCursor.NextFeature
                        Loop
                        ' The GSPOLY cursor is released as soon as the candidate search ends for
                        ' this watershed.
                        Marshal.ReleaseComObject(pGsPolyFeatCursor)

                        If Not (pGsFeature Is Nothing) Then
                            If ApConfigWork.pApProgMgr.GetProgDebug("", "") = 1 Then
                                ApConfigWork.pApProgMgr.pUtils.AddGraphicPolygon(pGsFeature.Shape, m_pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "poly", False, 0, False)
                            End If
                            ' The chosen polygon's key is read again, and the gage is looked up by
                            ' key alone to get the row whose values are copied.
                            sKeyValue = ApConfigWork.pApProgMgr.pUtils.GetValue(pGsFeature, sWshKeyfrom)
                            If sKeyValue = "" Then
                                sKeyValue = ApConfigWork.pApProgMgr.pUtils.GetValue(pGsFeature, "PNTID")
                            End If
                            pQueryFilter = New QueryFilter
                            pQueryFilter.WhereClause = sGagekeyfrom & "=" & sKeyValue
                            Dim pOutFeatCursor1 As ICursor
                            Dim pGageRow As IRow
                            ' (3)gage point

                            pOutFeatCursor1 = pGageFClass.Search(pQueryFilter, False)

                            pGageRow = pOutFeatCursor1.NextRow

                            If Not pGageRow Is Nothing Then
                                ' 2. For each waterway polygon, look through all selected LP gage stations to find 
                                'the best fit. A best-fit gage station is determined by the following criteria:
                                '       its drainage area is between 0.5 times to 1.5 times of the input waterway's drainage area; and 
                                '       the difference between waterway's drainage area and the gage's drainage area is minimum among
                                '       the rest of the LP stations. 
                                Dim dGA As Double
                                Dim dGageCode As Double
                                Dim nQField, nGsFeatures, nTotalLine As Long
                                ' For each period, the gage's R<n> is adjusted by the relative
                                ' area difference, and the result and a scaled Q are written to
                                ' the watershed.
                                For nNum = 0 To nNumb
                                    sWatershedID = "R" & nFrequencyFlow(nNum)

                                    dTmp = -1
                                    sMessage = ApConfigWork.pApProgMgr.pUtils.GetValue(pGageRow, sWatershedID)
                                    If IsNumeric(sMessage) Then
                                        dGA = CDbl(sMessage)

                                        sMessage = ApConfigWork.pApProgMgr.pUtils.GetValue(pGageRow, "DA")
                                        If IsNumeric(sMessage) Then
                                            dTmp = CDbl(sMessage)
                                        End If

                                        If dTmp > 0 Then
                                            ' The adjustment is R - 2*|Aw - DA|/DA*(R - 1); for
                                            ' example, R = 1.2, Aw = 120 and DA = 100 give 1.2 -
                                            ' 2*0.2*0.2 = 1.12. When DA is missing or not
                                            ' positive, the geometric areas dA and dGsArea are
                                            ' used in its place.
                                            dGageCode = dGA - 2 * Math.Abs(dWshArea - dTmp) / dTmp * (dGA - 1)
                                        Else
                                            dGageCode = dGA - 2 * Math.Abs(dA - dGsArea) / dGsArea * (dGA - 1)
                                        End If

                                        ' The Q source is C_Q<n> when that field exists and holds
                                        ' a number; otherwise the basic Q<n> field is tried.
                                        sWatershedID = "C_Q" & nFrequencyFlow(nNum)
                                        nQField = CLng(pTargetFeature.Fields.FindField(sWatershedID))

                                        sWatershedID = "Q" & nFrequencyFlow(nNum) & "_mod"
                                        nGsFeatures = CLng(pTargetFeature.Fields.FindField(sWatershedID))

                                        sMessage = ""
                                        If nQField >= 0 Then
                                            sMessage = "" & pTargetFeature.Value(CInt(nQField))
                                        End If
                                        If Not IsNumeric(sMessage) Then
                                            ' Just use the basic Qi field
                                            nQField = CLng(pTargetFeature.Fields.FindField("Q" & nFrequencyFlow(nNum)))
                                            If nQField > 0 Then
                                                sMessage = "" & pTargetFeature.Value(CInt(nQField))
                                            End If
                                        End If

                                        ' assign value to R_modi and Q_modi and restore Ri value
                                        sWatershedID = "R" & nFrequencyFlow(nNum) & "_mod"
                                        nTotalLine = CLng(pTargetFeature.Fields.FindField(sWatershedID))
                                        If IsNumeric(dGageCode) Then
                                            pTargetFeature.Value(CInt(nTotalLine)) = dGageCode
                                        End If
                                        If IsNumeric(sMessage) Then
                                            pTargetFeature.Value(CInt(nGsFeatures)) = pTargetFeature.Value(CInt(nQField)) * dGageCode
                                        End If
                                    End If
                                Next
                                ' copy the value from the gage point back to the Waterway polygon
                                sWatershedID = ApConfigWork.pApProgMgr.pUtils.GetValue(pGageRow, "STA_NUM")
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pTargetFeature, "STA_NUM", sWatershedID)
                                pTargetFeature.Store()

                                ' The matched gage OIDs build up as a comma-separated list, for
                                ' example "12, 40", which later feeds an IN clause to select those
                                ' gages.
                                If sMsg = "" Then
                                    sMsg = pGageRow.OID
                                Else
                                    sMsg = sMsg & ", " & pGageRow.OID
                                End If

                                ' The report names the gage by STA_NAME when that field is
                                ' populated, and otherwise by its object ID.
                                sWatershedID = ApConfigWork.pApProgMgr.pUtils.GetValue(pGageRow, "STA_NAME")
                                If sWatershedID <> "" Then
                                    sMessage = "Gage point's STA_NAME=" & sWatershedID & _
                                         " LayerName=" & pGageFClass.AliasName & "."
                                Else
                                    sMessage = "Gage point's " & pGageFClass.OIDFieldName & "=" & pGageRow.OID & _
                                            ". LayerName=" & pGageFClass.AliasName & "."
                                End If
                            Else
                                sMessage = "No matching gage is found within 50% of drainage area residing in the waterway."
                            End If
                            Marshal.ReleaseComObject(pOutFeatCursor1)

                        Else
                            sMessage = "No matching gage is found within 50% of drainage area residing in the waterway."
                        End If

                        ' One numbered line is appended per watershed that had a positive area,
                        ' whether or not a gage was matched.
                        If sReport = "" Then
                            sReport = nCt & ". " & pWatershedFClass.AliasName & " " & _
                                  pWatershedFClass.OIDFieldName & "=" & pTargetFeature.OID & _
                                ". " & sMessage
                        Else
                            sReport = sReport & vbCrLf & nCt & ". " & pWatershedFClass.AliasName & " " & _
                                  pWatershedFClass.OIDFieldName & "=" & pTargetFeature.OID & _
                                ". " & sMessage
                        End If
                    End If
                End If
                ' The status bar shows the "n of total" progress text built at the top of the
                ' loop.
                ApConfigWork.pApProgMgr.SetMsg(sStatus)
                pTargetFeature = pOutFeatCursor.NextFeature
            Loop

            ' Matched gages replace the current gage selection, and pStreamGagesSelSet is switched
            ' to this new selection so the Finally block re-applies it.
            If sMsg <> "" Then
                'Select the gage
                Dim pfilter As IQueryFilter
                pfilter = New QueryFilter
                pfilter.WhereClause = pStreamGagesFLayer.FeatureClass.OIDFieldName & " in (" & sMsg & ") "
                With CType(pStreamGagesFLayer, IFeatureSelection)
                    .SelectFeatures(pfilter, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
                    pStreamGagesSelSet = .SelectionSet
                    .SelectionChanged()
                End With
                '
                Dim pACtiveView As IActiveView
                pACtiveView = CType(ApConfigWork.pApProgMgr.pMap, IActiveView)
                If Not pACtiveView Is Nothing Then
                    pACtiveView.Refresh()
                End If
            End If

            ApConfigWork.pApProgMgr.SetMsg(sStatus)
            ' After a completed run, the user can choose to see the accumulated report in a text
            ' box.
            If MsgBox(m_caption & " operation successfully completed." & vbCrLf & _
            vbCrLf & "Would you like to see the report ? ", MsgBoxStyle.YesNo, m_caption) = MsgBoxResult.Yes Then
                ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(sReport, m_caption, Nothing, 1)
            End If
            bExtractEnv = True
' Early exits jump here, which skips the completion prompt but still runs the Finally block.
errout:
        Catch ex As Exception
            ' An exception clears the save flag, so StopEditing below discards every edit made
            ' during the run.
            bExtractEnv = False
            MsgBox(ex.Message, , m_caption)
        Finally
            ' End the edit operation.
            If Not (pWorkspaceEdit Is Nothing) Then
                ' Editing is stopped only if it was actually started, because validation failures
                ' exit before StartEditing.
                If pWorkspaceEdit.IsBeingEdited Then
                    pWorkspaceEdit.StopEditOperation()
                    pWorkspaceEdit.StopEditing(bExtractEnv)
                End If
            End If

            ' The watershed selection taken before processing is re-applied. Within this branch
            ' its count is positive, so bXOR is False when ReApplySelection is called.
            If Not (pWatershedSelSet Is Nothing) Then
                If pWatershedSelSet.Count > 0 Then
                    Dim bXOR As Boolean
                    If Not pWatershedSelSet Is Nothing Then
                        If pWatershedSelSet.Count > 0 Then
                            bXOR = False
                        Else
                            bXOR = True
                        End If
                    End If
                    ApConfigWork.pApUtilsGen.ReApplySelection(pWatershedFLayer, pWatershedSelSet, m_pMap, bXOR)
                End If
            End If

            ' The gage selection is re-applied with True as the last argument; after any match,
            ' this is the new selection made from the matched OIDs.
            If Not (pStreamGagesSelSet Is Nothing) Then
                If pStreamGagesSelSet.Count > 0 Then
                    ApConfigWork.pApUtilsGen.ReApplySelection(pStreamGagesFLayer, pStreamGagesSelSet, m_pMap, True)
                End If
            End If

            cDCon = Nothing
            cApLayer = Nothing
            ' cApLayers is passed ByRef, so clearing it here also clears the caller's variable in
            ' OnClick.
            cApLayers = Nothing
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Buffers a polygon through ITopologicalOperator; a negative dSize shrinks it. Any exception
    ''' returns Nothing, which NssLPGageExtr treats as a signal to use the unbuffered polygon.
    ''' </summary>
    Private Function BufferPoly(ByVal pPoly As IPolygon, ByVal dSize As Double) As IPolygon
        Dim pPolyBoudary As IPolygon
        Dim pTopo As ITopologicalOperator
        Try
            ' Assigning the polygon to an ITopologicalOperator variable gets the buffer interface
            ' from the same geometry object.
            pTopo = pPoly

            pPolyBoudary = CType(pTopo.Buffer(dSize), IPolygon)
        Catch ex As Exception
            pPolyBoudary = Nothing
            GoTo errout
        End Try

errout:
        Return pPolyBoudary
    End Function
End Class
