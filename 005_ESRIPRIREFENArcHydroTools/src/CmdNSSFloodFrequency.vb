' Exports the flow values of one watershed polygon into a timestamped copy of an Excel regression
' template, as an ArcMap command. OnCreate stores the application hook, and OnClick depends on it.
' OnClick loads the framework configuration. It then calls FindLayersR to resolve the Watershed
' layer and dispatches on the status returned: 0 runs NSSFloodFrequency, 1 stops, and anything
' else shows the message. NSSFloodFrequency reads its prefix, worksheet, template location and
' flow fields from the NSSParams section of ArcHydroTools.xml, then hands the chosen feature to
' ApConfigWSHP.ExportData.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.IO

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports System.Runtime.InteropServices


''' <summary>
''' The three GUID constants below give the COM class, interface and events identities used for
''' registration.
''' </summary>
<ComClass(CmdNSSFloodFrequency.ClassId, CmdNSSFloodFrequency.InterfaceId, CmdNSSFloodFrequency.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdNSSFloodFrequency")> _
Public Class CmdNSSFloodFrequency

    Inherits BaseCommand
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, adding this class's CLSID to the ArcMap
    ''' command category so the command can be placed in the UI.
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
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escapes that produce literal braces, so the key ends in the form
        ' {guid} as the registry expects.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Mirrors registration so unregistering the assembly removes the command from the category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

#Region "ClassId"
    ''' <summary>
    ''' Changing these values gives the command a new COM identity, so existing registrations and UI
    ''' placements would no longer resolve to it.
    ''' </summary>
    Public Const ClassId As String = "8d9e3da6-2c90-4ed5-b63f-e2e48810f630"
    Public Const InterfaceId As String = "961b983c-3086-406a-a452-cb161e31ff4c"
    Public Const EventsId As String = "84b0c2fe-26d2-4c34-aade-53df192ed3a7"
#End Region

    ''' <summary>
    ''' Set in OnCreate from the hook and read by OnClick to reach the current document; if it stays
    ''' Nothing, OnClick's call fails and the Catch shows the exception message.
    ''' </summary>
    Private m_application As IApplication

    Public m_pMxDoc As IMxDocument

    Public m_pMap As IMap
    Public m_pEditor As ESRI.ArcGIS.Editor.IEditor

    Public m_pProgmgr As ApProgworkMgr
    Private m_sHelpTopic As String
    Private cApfields As ApFields

    Public Sub New()
        Try
            MyBase.m_category = "Arc Hydro Tools" 'localizable text
            MyBase.m_caption = "Flood Frequency"  'localizable text
            MyBase.m_message = m_caption 'localizable text
            MyBase.m_toolTip = "NSS Flood Frequency" 'localizable text
            ' The name is taken from the type so it stays unique and is not localized.
            MyBase.m_name = Me.GetType().Name  'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' When the hook is Nothing, the enabled flag keeps the base class default.
        If Not hook Is Nothing Then
            m_application = hook
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then

                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        Try

            m_pMxDoc = m_application.Document
            m_pMap = m_pMxDoc.FocusMap


            ' The command stops here if the framework reports it is not loaded. The configuration
            ' file is loaded only once, on the first click where it is absent.
            If ApFrameworkLoaded(m_application, False, Me.GetType().ToString) Then
                If Not XMLLoaded("ArcHydroTools.xml") Then initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")

            Else
                Exit Sub
            End If

            ' Bit test on the debug level, e.g. level 3 (binary 11) has bit 2 set and logs, while
            ' level 1 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)

            Dim sMsg As String
            Dim cApLayers As ApLayers
            Select Case FindLayersR(cApLayers, sMsg)
                Case 0 'has valid cApLayers
                    NSSFloodFrequency(cApLayers, sMsg)
                    ' Any message left by the export, such as a missing template or a bad
                    ' selection, is shown to the user.
                    If Not sMsg = "" Then MsgBox(sMsg, , m_caption)
                Case 1 'user canceled or pause
                    Exit Sub
                Case Else ' has error 
                    ' Status 2 from a caught exception in FindLayersR, or any other non-zero,
                    ' non-one status, lands here.
                    ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
            End Select


        Catch ex As Exception
            MsgBox(ex.Message, , m_caption)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a status code and fills cApLayers and sMsg by reference; the caller treats 0 as
    ''' ready, 1 as cancelled and others as errors.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer

        Dim status As Integer = 0
        Dim iUseCustForm As Integer = 0
        Try
            Dim aptoolsMgr As ApProgworkMgr = apProgMgr
            Dim cApLayer As ApLayer
            cApLayers = New ApLayers
            cApLayer = cApLayers.Create("Watershed", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.lyrIfNameExist, Nothing, esriGeometryType.esriGeometryPolygon)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            Dim nodeAht As Xml.XmlNode = pApProgMgr.GetFunctionParamNode(ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "ApLayers[@TagName='CONTROLLAYERS']", "", "")
            Dim cApLayersOri As ApLayers
            ' The Watershed definition in the CONTROLLAYERS node of the config takes precedence;
            ' only when it is absent is a default built that requires the layer to exist.
            cApLayersOri = pApProgMgr.GetApLayers(nodeAht, "TagName")
            cApLayers = New ApLayers
            cApLayer = cApLayersOri.GetApLayerByTagName("Watershed")
            If cApLayer Is Nothing Then
                cApLayer = cApLayers.Create("Watershed", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.lyrMustExist, Nothing, esriGeometryType.esriGeometryPolygon)
            End If
            ' Marks the layer as an input before the request is handed to FindApLayers.
            cApLayer.ForInput = True
            cApLayers.Add(cApLayer, cApLayer.TagName)


            Dim sDescription As String = m_caption
            Dim sFilePath As String = getExePath & helpFileName
            Dim sHelpTopic As String = m_caption
            Dim iVerify As Integer = 0
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim oApForm As ApForm = Nothing
            If iUseCustForm = 0 Then oApForm = Nothing

            ' Passes the layer request with single-column display settings; the status it returns
            ' becomes this function's result.
            status = FindApLayers(cApLayers, ConfigNodeName("ArcHydroTools.xml"), sMsg, sDescription, sFilePath, sHelpTopic, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, oApForm, 1)

        Catch ex As Exception
            ' Any exception maps to status 2, which OnClick reports through ShowMessage.
            status = 2 'error accured
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return status

    End Function

    ''' <summary>
    ''' Returns 0 after an export attempt or after a caught exception, and -1 when validation fails;
    ''' OnClick ignores this value and only reads exMessage.
    ''' </summary>
    Public Function NSSFloodFrequency(ByRef cApLayers As ApLayers, ByRef exMessage As String) As Integer

        ' open XLS file has flow data
        ' open NSSPARAM tab find name of flow tab
        ' write flow values to new tab in XLS "_year_month_"

        Dim success As Integer

        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureLayer As IFeatureLayer
        Dim pSelectionSet As ISelectionSet = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pFeature As IFeature
        Dim iSelected As Integer
        Dim m, t, c, n, o As Integer, sError As String

        Try
            Dim pApLayer As ApLayer = cApLayers.GetApLayerByTagName("Watershed")

            Dim SAVEASFF As String = pApProgMgr.GetFunctionParam(ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "SAVEASFF", "", "")
            ' An empty setting falls back to the prefix "FF" for the output file name.
            If Trim(SAVEASFF) = "" Then SAVEASFF = "FF"
            Dim cApFlowFields As ApFields, sAllJustFieldNames As String
            Dim nodeAht As Xml.XmlNode = pApProgMgr.GetFunctionParamNode(ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "ApFields[@TagName='FLOWFIELDS']", "", "")
            ' Flow fields come from the FLOWFIELDS config node; without it, six default fields are
            ' built for return periods 2 to 100.
            If Not nodeAht Is Nothing Then
                cApFlowFields = pApProgMgr.GetApFields(nodeAht)
            Else
                cApFlowFields = New ApFields

                Dim returns() As Integer = {2, 5, 10, 25, 50, 100}
                Dim ApFld As ApField
                For c = 0 To 5
                    ApFld = cApFlowFields.Create("Q" & returns(c), ApField.ApFieldMustExist.fldIfNameExist)
                    ' Example: c=0 gives field Q2 with "R=5;C=3", and c=5 gives Q100 with
                    ' "R=10;C=3", so the six fields map to rows 5 through 10 of column 3.
                    ApFld.AdditionalParams = "R=" & c + 5 & ";C=3"
                    cApFlowFields.Add(ApFld, ApFld.TagName)
                Next
            End If

            Dim XLSPathName As String
            Dim XLSTemplatePathName As String
            Dim mxdPath As String
            Dim WORKBOOK As String
            Dim sCaption As String
            Dim headRows As Integer

            mxdPath = pApProgMgr.pUtils.GetMxdPath(pApProgMgr.pApp)
            ' Guarantees a trailing backslash so the folder name can be appended, e.g. "proj"
            ' becomes "proj\".
            mxdPath = IIf(Right(mxdPath, 1) = "\", mxdPath, mxdPath & "\")
            XLSPathName = mxdPath & "XLSFiles\" 'Location of Information Reports
            ' Output workbooks go in an XLSFiles folder beside the map document, which is created
            ' if missing.
            MakeSureDirectoryPathExists(XLSPathName)

            WORKBOOK = pApProgMgr.GetFunctionParam(ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "FLOWWORKSHEET", "", "")
            If WORKBOOK = "" Then WORKBOOK = "FFLOW"


            XLSTemplatePathName = GetXLSLocation(pApProgMgr, "NSSParams", "FLOWDOCLOCATION", "FLOWDOCNAMEFF")
            ' Dir returns an empty string when the template file does not exist, so the run stops
            ' with -1 before any feature is read.
            If Trim(Dir(XLSTemplatePathName)) = "" Then
                exMessage = "Excel Regression Calculation File: " & XLSTemplatePathName & " is not found."
                success = -1
                Exit Try
            End If

            pFeatureLayer = CType(pApLayer.pLayer, IFeatureLayer)
            If pFeatureLayer IsNot Nothing Then
                pFeatureClass = pFeatureLayer.FeatureClass
                pSelectionSet = CType(pFeatureLayer, IFeatureSelection).SelectionSet
                iSelected = pSelectionSet.Count
                ' Selection rules: with nothing selected, a class holding exactly one feature is
                ' used directly, and a class holding several is rejected; a selection of more than
                ' one is also rejected.
                If iSelected = 0 Then
                    iSelected = pFeatureClass.FeatureCount(Nothing)
                    If iSelected > 1 Then
                        exMessage = "No feature is selected in layer " & pFeatureClass.AliasName & ControlChars.NewLine & "Please select a feature before continue."
                        success = -1
                        Exit Try
                    ElseIf iSelected = 1 Then
                        pFeatureCursor = pFeatureClass.Search(Nothing, False)
                    End If
                ElseIf iSelected > 1 Then
                    exMessage = "More than one feature in layer " & pFeatureClass.AliasName & ControlChars.NewLine & "Please select a single feature before continue."
                    success = -1
                    Exit Try
                End If
            End If

            ' Reached with exactly one selected feature, or with an empty selection on an empty
            ' class; in the second case NextFeature returns Nothing and the "No feature is
            ' selected." message follows.
            If pFeatureCursor Is Nothing Then
                pSelectionSet.Search(Nothing, False, pFeatureCursor)
            End If
            pFeature = pFeatureCursor.NextFeature
            If pFeature Is Nothing Then
                exMessage = "No feature is selected."
                success = -1
                Exit Try
            End If

            Dim hydroID As String
            ' The HYDROID value identifies the watershed in the output file name.
            hydroID = apProgMgr.pUtils.GetHydroID(pFeature, "HYDROID")
            Dim sNewXLSFileName As String
            ' Builds prefix_hydroID_ followed by year, month, day, hour, minute and second, each
            ' padded to two digits (month 3 becomes "03"), so repeated runs produce distinct files
            ' unless they fall in the same second.
            sNewXLSFileName = SAVEASFF & "_" & hydroID & "_" & Now.Year & IIf(Len(CStr(Now.Month)) = 1, "0" & Now.Month, Now.Month) & IIf(Len(CStr(Now.Day)) = 1, "0" & Now.Day, Now.Day) & IIf(Len(CStr(Now.Hour)) = 1, "0" & Now.Hour, Now.Hour) & IIf(Len(CStr(Now.Minute)) = 1, "0" & Now.Minute, Now.Minute) & IIf(Len(CStr(Now.Second)) = 1, "0" & Now.Second, Now.Second) & ".xls"
            ' Field indexes must be resolved against this feature class before the export reads
            ' values from the feature.
            cApFlowFields.UpdateFieldsIndex(pFeatureClass)
            ' Copies the template to the new file and writes the flow values into the configured
            ' worksheet; any problem is reported back through exMessage.
            ApConfigWSHP.ExportData(pFeature, XLSTemplatePathName, cApFlowFields, WORKBOOK, XLSPathName & sNewXLSFileName, exMessage)

        Catch ex As Exception
            ' The exception is shown here rather than passed back, and the function still returns
            ' 0.
            pApProgMgr.pUtils.ShowMsgBox("NSS Flood Frequency: " & ex.Message & ControlChars.NewLine & " Detailed Error Message: " & ex.ToString, m_caption, Nothing, 1)
        Finally
            ' Runs on every path, including each Exit Try, so the COM cursor is released whether
            ' or not the export happened.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try

        Return success

    End Function

End Class
