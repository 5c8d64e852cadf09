' Adds an ArcMap command that runs a regression workbook against one watershed polygon and saves
' the result as a new Excel file. OnClick reads its settings from the NSSParams parameters of the
' ArcHydroTools.xml configuration: output prefix, Excel field list, worksheet, workbook location
' and control layers. It resolves the Watershed layer through FindLayersR and requires exactly one
' target feature. It then passes that feature, the template workbook and a time-stamped output
' path to ExtractParams.CalculateRegression. OnCreate must run first, since OnClick reads the
' application it stored, and a message from any stage ends the click.
Imports System.Diagnostics

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' This Guid equals ClassId below and, together with the ProgId, is how COM clients locate the
''' command.
''' </summary>
<System.Runtime.InteropServices.Guid("126202de-858f-4fa3-b2ac-6fe364d0cb91")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdCalculateRegression")> _
Public Class CmdNSSCalculateRegression
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As [Type])
        'Add any COM registration code after the ArcGISCategoryRegistration() call
        Call ArcGISCategoryRegistration(registerType)
    End Sub
    <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As [Type])
        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
        Call ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As [Type])
        ' Literal doubled braces give HKEY_CLASSES_ROOT\CLSID\{g} for a GUID g, the key MxCommands
        ' registers under and later removes.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As [Type])
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region


    ''' <summary>
    ''' The document and its focus map are re-read at the start of every click, so these public
    ''' fields reflect the latest run.
    ''' </summary>
    Public m_pMxDoc As IMxDocument
    Public m_pMap As IMap
    Public m_pEditor As IEditor
    Public m_pProgmgr As ApProgworkMgr   'So we can define m_pProgmgr = ApProgMgr
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Assigned at each click to the same title, NSSParams, that the parameter lookups use.
    ''' </summary>
    Public K_FUNCTIONNAME As String
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "126202de-858f-4fa3-b2ac-6fe364d0cb91"
    Public Const InterfaceId As String = "b9b859f9-b23a-422c-99f9-c006e34b3bda"
    Public Const EventsId As String = "d46c1fe3-eada-43a2-94a2-47f008b9356e"
#End Region

    ''' <summary>
    ''' Stored by OnCreate; OnClick reads it before any framework check.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        Try
            MyBase.m_category = "Arc Hydro Tools" 'read localized strings???
            MyBase.m_caption = "Calculate Regression"
            MyBase.m_message = MyBase.m_caption
            MyBase.m_toolTip = MyBase.m_caption
            MyBase.m_name = Me.GetType.Name '(strings module not used)
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
            Return
        End If

        Me.m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            MyBase.m_enabled = True
        Else
            MyBase.m_enabled = False
        End If
    End Sub

    Public Overloads Overrides Sub OnClick()
        Dim sMsg As String = ""
        Dim sLayerMsg As String = ""
        Dim sXLSFile As String
        Dim pFC As IFeatureClass
        Dim pCursor As IFeatureCursor
        Dim pSelectionSet As ISelectionSet
        Dim pAhObjects As ApLayers
        Dim sXLSField As String
        Dim pWatershedApLayer As ApLayer
        Dim sWatershedHydroID As String
        Dim sSheetName As String

        ' Every GetFunctionParam and GetFunctionParamNode call below looks up its value under this
        ' title in the configuration node.
        Const sTitle As String = "NSSParams"
        Dim xnl As Xml.XmlNode
        Dim ApWatershedFields As ApFields
        Dim sResultMsg As String
        Dim pWSInputFeature As IFeature
        Dim sSaveAsRC As String
        Dim sSaveAsFileName As String
        Dim sSaveAsLocation As String
        Dim pWSXLSProjPath As String
        Dim sWSXLSProjPath As String
        Dim sOutputFile As String
        Dim iChk As Integer

        Try
            '8/20/2018, DEBUG10.2, override default May 2018 release
            K_FUNCTIONNAME = "NSSParams"
            m_pMxDoc = CType(m_application.Document, IMxDocument)
            m_pMap = m_pMxDoc.FocusMap

            If Not ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then Exit Sub

            If Not XMLLoaded("ArcHydroTools.xml") Then
                Call ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel)
            End If

            If (Not apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False)) Then Exit Sub
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"))

            'Check for Spatial Analyst License
            Call RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If Not sMsg = "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            '
            'SelectedWatershed
            '
            sSaveAsRC = apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), sTitle, "SAVEASRC", "", "")
            ' An empty or blank SAVEASRC setting falls back to the prefix RC, which starts every
            ' output file name.
            If Trim(sSaveAsRC) = "" Then
                sSaveAsRC = "RC" 'Regression calculate
            End If

            ' The EXCELFIELDS list is the only setting here without a fallback; a missing node
            ' ends the click with a message.
            xnl = apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), sTitle, "ApFields[@TagName='EXCELFIELDS']", "", "")
            If Not xnl Is Nothing Then
                ApWatershedFields = apProgMgr.GetApFields(xnl)
            Else
                MsgBox("Parameters not defined in the XML.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            pWSXLSProjPath = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
            sWSXLSProjPath = pWSXLSProjPath

            ' A trailing backslash is added only when missing, so a document folder of C:\Work and
            ' one of C:\Work\ both give C:\Work\XLSFiles\ as the output folder.
            ' MakeSureDirectoryPathExists then creates that folder if absent.
            sWSXLSProjPath = IIf(Right(sWSXLSProjPath, 1) = "\", sWSXLSProjPath, sWSXLSProjPath & "\")
            sOutputFile = sWSXLSProjPath & "XLSFiles\"
            MakeSureDirectoryPathExists(sOutputFile)

            sSheetName = apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), sTitle, "EXCELWORKSHEET", "", "")
            ' The template workbook path comes from the EXCELDOCLOCATION and EXCELDOCNAME
            ' settings. Dir returns an empty string when nothing exists at that path, which stops
            ' the click.
            sXLSFile = GetXLSLocation(pApProgMgr, sTitle, "EXCELDOCLOCATION", "EXCELDOCNAME")
            If Trim(Dir(sXLSFile)) = "" Then
                MsgBox("Excel Regression Calculation File: " + sXLSFile + " is not found.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            ' The DATA default is applied only after the workbook check, so a missing workbook is
            ' reported before the sheet name matters.
            If sSheetName = "" Then
                sSheetName = "DATA"
            End If

            ' The control layers configured under CONTROLLAYERS may already describe Watershed; if
            ' not, a polygon layer request is created with that tag.
            xnl = apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), sTitle, "ApLayers[@TagName='CONTROLLAYERS']", "", "")
            Dim pCLayers As ApLayers = apProgMgr.GetApLayers(xnl, "TagName")

            pAhObjects = New ApLayers
            pWatershedApLayer = pCLayers.GetApLayerByTagName("Watershed")
            If (pWatershedApLayer Is Nothing) Then
                pWatershedApLayer = pAhObjects.Create("Watershed", ForInput:=True)
                pWatershedApLayer.ShapeType = esriGeometryType.esriGeometryPolygon
            End If
            ' These two settings apply whichever source supplied the layer, and the request then
            ' goes into a fresh collection.
            pWatershedApLayer.ForInput = True
            pWatershedApLayer.AllowNull = False
            pAhObjects.Add(pWatershedApLayer, pWatershedApLayer.TagName)

            ' pAhObjects is not Nothing, so FindLayersR skips its own Watershed setup and resolves
            ' this prepared collection. A 1 means cancel and ends quietly; other nonzero codes
            ' show any message.
            iChk = FindLayersR(pAhObjects, sLayerMsg)
            If iChk Then
                If iChk = 1 Then 'Cancel
                    Exit Sub
                End If
                If Not sLayerMsg = "" Then
                    ShowMessage(sLayerMsg)
                End If
                Exit Sub
            End If

            Dim pWatershedLayer As IFeatureLayer = pAhObjects.GetApLayerByTagName("Watershed").pLayer
            Dim pFeatureSelection As IFeatureSelection
            pFC = pWatershedLayer.FeatureClass
            pFeatureSelection = pWatershedLayer
            pSelectionSet = pFeatureSelection.SelectionSet
            Dim iSelectCount As Integer = pSelectionSet.Count()
            ' Choosing the feature: with no selection, a class of at most one feature is read
            ' directly, and a larger class asks for a selection. Several selected features are
            ' refused, and exactly one selected is read through the selection set. An empty class
            ' passes the first branch and is caught when NextFeature returns Nothing.
            If iSelectCount = 0 Then
                iSelectCount = pFC.FeatureCount(Nothing)
                If iSelectCount > 1 Then
                    MsgBox("No feature is selected in layer " & pFC.AliasName & "." & vbCrLf & _
                     "Please select a feature before continuing.", MsgBoxStyle.OkOnly, m_caption)
                    Exit Sub
                Else
                    pCursor = pFC.Search(Nothing, False)
                End If
            ElseIf iSelectCount > 1 Then
                MsgBox("There are more than one selected features in layer " & pFC.AliasName & "." & vbCrLf & _
                     "Please select a single feature before continuing.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            Else
                pSelectionSet.Search(Nothing, False, pCursor)
            End If
            pWSInputFeature = pCursor.NextFeature
            If pWSInputFeature Is Nothing Then
                MsgBox("No feature is selected.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            ' The cursor is released as soon as the feature is read; setting it to Nothing keeps
            ' the Finally block from releasing it twice.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            sWatershedHydroID = apProgMgr.pUtils.GetHydroID(pWSInputFeature, "HYDROID")
            ' Each date and time part is zero-padded to two digits and joined without separators.
            ' For example, prefix RC, HydroID 57, month 3, day 9 and hour 14 give RC_W_57_, then
            ' the four-digit year, 03, 09, 14, minutes and seconds, then .xls. Runs in different
            ' seconds therefore get different names.
            sSaveAsFileName = sSaveAsRC & "_W_" & sWatershedHydroID & "_" & _
                CStr(Year(Now)) & _
                IIf(Len(CStr(Month(Now))) = 1, "0" & CStr(Month(Now)), Month(Now)) & _
                IIf(Len(CStr(Day(Now))) = 1, "0" & CStr(Day(Now)), Day(Now)) & _
                IIf(Len(CStr(Hour(Now))) = 1, "0" & CStr(Hour(Now)), Hour(Now)) & _
                IIf(Len(CStr(Minute(Now))) = 1, "0" & CStr(Minute(Now)), Minute(Now)) & _
                IIf(Len(CStr(Second(Now))) = 1, "0" & CStr(Second(Now)), Second(Now)) & _
                ".xls"
            ' CalculateRegression reports through two output strings; when both are set, they are
            ' joined with a line break so one message box shows them.
            ExtractParams.CalculateRegression(pWSInputFeature, _
                                sXLSFile, _
                                ApWatershedFields, _
                                sSheetName, _
                                sOutputFile & sSaveAsFileName, m_caption, sResultMsg, sMsg)
            If Not sResultMsg = "" Then
                If Not sMsg = "" Then
                    sMsg = sMsg & vbCrLf & sResultMsg
                Else
                    sMsg = sResultMsg
                End If
            End If
            If Not sMsg = "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
            End If

        Catch ex As Exception
            ' ex.ToString shows the exception type and stack trace, not just the message.
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, m_caption)

        Finally
            ' Releases the cursor if an early exit or an exception left it open.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Resolves the requested layers against the ArcHydroTools.xml configuration node through
    ''' ApConfig.FindApLayers and returns its code, or 2 with a prefixed message on an exception.
    ''' OnClick always passes a filled collection; only a Nothing argument makes this method build a
    ''' default Watershed input request itself.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer


        Dim iChk As Integer = 0
        Try
            Dim pProgMgr As ApProgworkMgr
            Dim pApHydroLayer As ApLayer

            pProgMgr = apProgMgr
            If (cApLayers Is Nothing) Then
                cApLayers = New ApLayers
                pApHydroLayer = cApLayers.Create("Watershed", ForInput:=True)
                'clean up the fields for the second location--check if there is a better place to put it
                Dim pApHydroFields As ApFields = pApHydroLayer.Fields

                cApLayers.Add(pApHydroLayer, pApHydroLayer.TagName)
            End If
            Dim sCaption As String
            Dim sHelpFilePath As String
            Dim sTitle As String
            sCaption = MyBase.m_caption
            sHelpFilePath = ApConfig.getExePath + helpFileName
            sTitle = MyBase.m_caption
            Dim nCols As Integer = 1
            Dim iUseCustForm As Integer = 0
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iVerify As Integer = 1
            Dim pApForm As ApForm = Nothing
            Dim iUseDescName As Integer
            If iUseCustForm = 0 Then
                pApForm = Nothing
            End If
            ' iUseDescName is 1 regardless of the form setting, and with iUseCustForm at 0,
            ' pApForm stays Nothing.
            iUseDescName = 1
            iChk = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, _
                    sCaption, sHelpFilePath, sTitle, iVerify, _
                    iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, _
                    dChar2Width, iUseDescName, pApForm, 1)
        Catch ex As Exception
            ' OnClick treats 2 like any non-cancel failure and shows sMsg.
            iChk = 2
            sMsg = "FindLayers,-192 " + ex.Message
        End Try
        Return iChk

    End Function
End Class
