' An ArcMap command that runs a regression calculation for one watershed polygon through an Excel
' workbook and saves the result as a timestamped copy. OnClick first confirms the framework and
' configuration are loaded and the document is saved. It then checks the Spatial Analyst license
' and reads the "NSSParams" settings: the output prefix, the field list, the worksheet, and the
' workbook path resolved by GetXLSLocation. FindLayersR binds the Watershed layer, exactly one
' feature is chosen, and that feature is handed to ExtractParams.CalculateRegression. OnCreate
' must run before OnClick, because OnClick reads m_application, which OnCreate sets.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Xml
Imports ESRI.ArcGIS.Geoanalyst
Imports ESRI.ArcGIS.SpatialAnalyst
''' <summary>
''' Summary description for CmdCalculateRegression.
''' </summary>
<ComClass(CmdCalculateRegression.ClassId, CmdCalculateRegression.InterfaceId, CmdCalculateRegression.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdCalculateRegression")> _
Public Class CmdCalculateRegression
    Inherits BaseCommand

    ''' <summary>
    ''' OnClick reassigns the document and map fields from m_application on every click, so they
    ''' always reflect the current focus map.
    ''' </summary>
    Public m_pMxDoc As IMxDocument
    Public m_pMap As IMap
    Public m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Public m_pProgmgr As ApProgworkMgr

    Private m_sHelpTopic As String


    ''' <summary>
    ''' OnClick overwrites this with "NSSParams" on each click; the same string selects every
    ''' configuration parameter read there.
    ''' </summary>
    Public K_FUNCTIONNAME As String

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to ArcMap's command category
    ''' under its own CLSID.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so a GUID g gives the
        ' key HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' ComClass registers the command under these GUIDs, so changing ClassId registers it as a
    ''' different COM class.
    ''' </summary>
    Public Const ClassId As String = "126202de-858f-4fa3-b2ac-6fe364d0cb91"
    Public Const InterfaceId As String = "b9b859f9-b23a-422c-99f9-c006e34b3bda"
    Public Const EventsId As String = "d46c1fe3-eada-43a2-94a2-47f008b9356e"
    ''' <summary>
    ''' Set only in OnCreate when the hook is not Nothing; OnClick dereferences it without a check.
    ''' </summary>
    Private m_application As IApplication
    Public Sub New()
        Try
            m_category = "Arc Hydro Tools" 'localizable text 
            m_caption = "Calculate Regression" 'localizable text 
            m_message = m_caption 'localizable text 
            m_toolTip = m_caption 'localizable text 
            ' The command's identifier comes from the type name, so renaming the class changes it.
            m_name = Me.GetType.Name 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

        Catch ex As Exception
            ' A failure here is only traced, and the command is still created with whatever text
            ' was already assigned.
            Trace.WriteLine(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' This commandbutton calculates regression
    ''' </summary>
    ''' <param name="hook"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With a Nothing hook, m_application stays Nothing and m_enabled keeps the base class
        ' default.
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
            If m_enabled = False Then

            End If
        End If

    End Sub
    ''' <summary>
    ''' When click, it calculates the regression data
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
        Dim pApModelLayers As ApLayers
        Dim pApControlFields As ApFields
        Dim sControlLayerNodeName As String

        Dim pApWorkLayers As ApLayers
        Dim sMsg As String
        Dim iRet As Integer
        Dim sPath As String
        Dim sxlsFullname As String
        Dim sXLSName As String
        Dim LocationNodeName As String = "NSSParams"
        Dim pApWorkLayer As ApLayer
        Dim pLayer As IFeatureLayer
        Dim pClass As IFeatureClass
        Dim pSelectSet As ISelectionSet
        Dim pSelectFeatureSet As IFeatureSelection
        Dim nNoSelected As Integer
        Dim pCursor As IFeatureCursor = Nothing
        Dim pFeature As IFeature
        Dim pHydroID As String = ""
        Dim sLayerMsg As String = ""
        Dim sResultPref As String
        Dim pResultNode As XmlNode
        Dim xlSheetName As String
        Dim sXLSLocation As String
        Dim sSaveAsRC As String
        Dim lngRet As Long
        Dim sOutMsg As String

        Try
            K_FUNCTIONNAME = LocationNodeName

            m_pMxDoc = m_application.Document
            m_pMap = m_pMxDoc.FocusMap

            ' The order matters: the framework must be loaded before the config XML is
            ' initialised. The document must also be saved, because the output folder is derived
            ' from the document's path further down.
            If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) = True Then
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel)
                End If
                If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, , m_caption, False) = False Then
                    Exit Sub
                End If
            Else
                Exit Sub
            End If

            ' Bit 2 of the debug level turns on this log line.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"))
            End If


            ' The license check reports only through sMsg, and an empty string means the license
            ' is available.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' The output file prefix defaults to "RC" when SAVEASRC is blank or whitespace.
            sSaveAsRC = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, LocationNodeName, "SAVEASRC")
            If Trim(sSaveAsRC) = "" Then
                sSaveAsRC = "RC"
            End If

            ' The EXCELFIELDS field list is mandatory; without it nothing can be passed to the
            ' calculation, so the command stops.
            pResultNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, LocationNodeName, "ApFields[@TagName='EXCELFIELDS']")

            If Not pResultNode Is Nothing Then
                pApControlFields = ApConfigWork.apProgMgr.GetApFields(pResultNode)
            Else
                MsgBox("Parameters not defined in the XML.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If


            ' Output goes to an XLSFiles folder beside the document. For example, a path of
            ' C:\proj becomes C:\proj\XLSFiles\, and the trailing backslash is added only when
            ' missing.
            sPath = ApConfigWork.apProgMgr.pUtils.GetMxdPath(ApConfigWork.apProgMgr.pApp)

            sPath = IIf(Right(sPath, 1) = "\", sPath, sPath & "\")
            sxlsFullname = sPath & "XLSFiles\"

            ApConfigWork.MakeSureDirectoryPathExists(sxlsFullname)

            xlSheetName = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, LocationNodeName, "EXCELWORKSHEET")

            ' Dir returns an empty string when no file matches, so this aborts when the resolved
            ' workbook does not exist.
            sXLSLocation = GetXLSLocation(ApConfigWork.pApProgMgr, LocationNodeName)
            If Trim(Dir(sXLSLocation)) = "" Then
                MsgBox("Excel Regression Calculation File: " & sXLSLocation & " is not found.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            ' The worksheet name defaults to "DATA" when EXCELWORKSHEET is empty.
            If xlSheetName = "" Then
                xlSheetName = "DATA"
            End If

            pResultNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, LocationNodeName, "ApLayers[@TagName='CONTROLLAYERS']")
            pApModelLayers = ApConfigWork.apProgMgr.GetApLayers(pResultNode)



            pApWorkLayers = New ApLayers

            ' When the configured control layers have no "Watershed" entry, a polygon definition
            ' is created so that one can still be looked up.
            pApWorkLayer = pApModelLayers.GetApLayerByTagName("Watershed")
            If pApWorkLayer Is Nothing Then
                pApWorkLayer = pApWorkLayers.Create("Watershed")
                pApWorkLayer.ShapeType = esriGeometryType.esriGeometryPolygon
            End If
            ' The layer is marked as a required input before lookup, so FindLayersR must bind it
            ' to an actual layer.
            pApWorkLayer.ForInput = True
            pApWorkLayer.AllowNull = False
            pApWorkLayers.Add(pApWorkLayer, pApWorkLayer.TagName)

            ' A return of 1 exits silently, which the function's own header describes as a
            ' reselect. Any other nonzero value shows the collected message, if there is one, and
            ' stops.
            iRet = FindLayersR(pApWorkLayers, sLayerMsg)
            If iRet <> 0 Then
                If iRet = 1 Then
                    Exit Sub
                End If
                If sLayerMsg <> "" Then
                    ApConfigG.ShowMessage(sLayerMsg)
                End If
                Exit Sub
            End If

            ' The layer is fetched again by tag after FindLayersR, because that call may replace
            ' the collection passed ByRef.
            pApWorkLayer = pApWorkLayers.GetApLayerByTagName("Watershed")
            pLayer = pApWorkLayer.pLayer
            pClass = pLayer.FeatureClass

            ' The feature layer is cast to IFeatureSelection to reach its current selection.
            pSelectFeatureSet = pLayer

            pSelectSet = pSelectFeatureSet.SelectionSet
            nNoSelected = pSelectSet.Count

            ' Feature choice works like this. With nothing selected, a class holding exactly one
            ' feature is used automatically, and a class with more than one requires a selection.
            ' An empty class yields a cursor with no rows, which is caught just below. A single
            ' selected feature is read through the selection, and two or more selected features
            ' are rejected.
            If nNoSelected = 0 Then
                nNoSelected = pClass.FeatureCount(Nothing)
                If nNoSelected > 1 Then
                    MsgBox("No feature is selected in layer " & pClass.AliasName & "." & vbCrLf & _
                        "Please select a feature before continuing.", MsgBoxStyle.OkOnly, m_caption)
                    Exit Sub
                ElseIf nNoSelected = 1 Then
                    pCursor = pClass.Search(Nothing, False)
                Else
                    pCursor = pClass.Search(Nothing, False)
                End If
            ElseIf nNoSelected > 1 Then
                MsgBox("There are more than one selected features in layer " & pClass.AliasName & "." & vbCrLf & _
                    "Please select a single feature before continuing.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            Else
                pSelectSet.Search(Nothing, False, pCursor)
            End If

            ' Only the first row is used. The cursor is released as soon as it is read and set to
            ' Nothing, so the Finally block does not release it a second time.
            pFeature = pCursor.NextFeature
            If pFeature Is Nothing Then
                MsgBox("No feature is selected.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            Else
                If Not pCursor Is Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
            End If

            ' The file name is prefix_W_HydroID followed by year and two-digit month, day, hour,
            ' minute and second. For example, month 3 becomes "03", giving a name like
            ' RC_W_57_yyyyMMddHHmmss.xls.
            pHydroID = ApConfigWork.apProgMgr.pUtils.GetHydroID(pFeature)
            sXLSName = sSaveAsRC & "_W_" & pHydroID & "_" & CStr(Year(Now))
            sXLSName = sXLSName & IIf(Len(CStr(Month(Now))) = 1, "0" & CStr(Month(Now)), Month(Now))
            sXLSName = sXLSName & IIf(Len(CStr(DateAndTime.Day(Now))) = 1, "0" & CStr(DateAndTime.Day(Now)), DateAndTime.Day(Now))
            sXLSName = sXLSName & IIf(Len(CStr(Hour(Now))) = 1, "0" & CStr(Hour(Now)), Hour(Now))
            sXLSName = sXLSName & IIf(Len(CStr(Minute(Now))) = 1, "0" & CStr(Minute(Now)), Minute(Now))
            sXLSName = sXLSName & IIf(Len(CStr(Second(Now))) = 1, "0" & CStr(Second(Now)), Second(Now))
            sXLSName = sXLSName & ".xls"

            ' The template workbook, field list, sheet and full output path go to the calculation.
            ' Problems come back through the two message strings, which are all this method uses
            ' to report the outcome.
            lngRet = WshpTools.ExtractParams.CalculateRegression(pFeature, sXLSLocation, _
                pApControlFields, xlSheetName, sxlsFullname & sXLSName, m_caption, sOutMsg, sMsg)
            ' Both messages are joined with a line break, so the user sees them in a single box.
            If sOutMsg <> "" Then
                If sMsg <> "" Then
                    sMsg = sMsg & vbCrLf & sOutMsg
                Else
                    sMsg = sOutMsg
                End If
            End If
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            Exit Sub
        Catch ex As Exception
            ' Any unexpected exception is shown in full, including its stack trace, rather than
            ' logged.
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, m_caption)
        Finally
            ' This releases the cursor on exception paths, or when the method exits before the
            ' feature was read.
            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Sub

    Private Function FindLayersR( _
                                    ByRef cApLayers As ApLayers, _
                                    ByRef sMsg As String) As Integer
        '----------------------------------------------------------------------------------------
        ' Procedure : FindLayersR
        ' DateTime  : 6/16/2009 13:14
        ' Purpose   : Find the requested layers and associate with the data Pane's TOC later. Similar to FindLayers
        '           :   used to other command button to choose the input datasets
        ' Inputs    :
        ' Outputs   : 
        ' Returns   : FindLayersR = 0 for success
        '           :           = 1 for not failed just reselect
        '----------------------------------------------------------------------------------------
        Dim pAplayer As ApLayer
        Dim longStart As Long
        Dim lngRet As Long
        Dim sMsgTitle As String
        Dim sHelpFileLocal As String
        Dim sDisp As String
        Dim iVerify As Integer
        Dim iUseCustForm As Integer
        Dim iGap As Integer
        Dim iMinInputWidth As Integer
        Dim iMinLabelWidth As Integer
        Dim dChar2Width As Double
        Dim nCols As Integer
        Dim pForm As ApForm = Nothing
        Dim pApProgWork As ApProgworkMgr
        Dim iUseDescName As Integer
        Dim pFields As ApFields

        Try
            longStart = Date.Now.Ticks

            pApProgWork = ApConfigWork.apProgMgr
            ' When given Nothing, a default Watershed layer definition is created; because the
            ' parameter is ByRef, the caller receives the new collection.
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
                pAplayer = cApLayers.Create("Watershed", True)
                pFields = pAplayer.Fields
                cApLayers.Add(pAplayer, pAplayer.TagName)

            End If
            ' The title, help file, display text and the fixed settings below are handed unchanged
            ' to ApConfig.FindApLayers.
            sMsgTitle = m_caption
            sHelpFileLocal = ApConfig.getExePath & ApConfigAHT.helpFileName
            sDisp = m_caption
            iVerify = 1
            iUseCustForm = 0
            iGap = 5
            iMinInputWidth = 100
            iMinLabelWidth = 60
            dChar2Width = 0.8
            nCols = 1
            pForm = Nothing
            iUseDescName = 1
            ' With iUseCustForm at 0 no custom form is passed, so pForm stays Nothing.
            If iUseCustForm = 0 Then
                pForm = Nothing
            End If

            ' FindApLayers's return value becomes this function's result, and its messages come
            ' back through the ByRef sMsg.
            lngRet = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName, sMsg, _
                                sMsgTitle, sHelpFileLocal, sDisp, iVerify, iUseCustForm, nCols, iGap, _
                                iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pForm)

            Return lngRet
        Catch ex As Exception
            ' An exception returns 2 with a "-192" message, which OnClick treats as a failure and
            ' displays.
            FindLayersR = 2
            sMsg = "FindLayers," & CStr(-192) & " " & ex.Message
        Finally
        End Try
    End Function


    Public Function GetXLSLocation(ByVal pProgmgr As ApProgworkMgr, Optional ByVal FUNCTIONNAME As String = "NSSParams", _
                               Optional ByVal ExcelLocation As String = "EXCELDOCLOCATION", _
                               Optional ByVal ExcelFilename As String = "EXCELDOCNAME") As String
        Dim exePath As String
        Dim tempPath As String

        ' The result starts as the configured workbook location, which is treated as a complete
        ' file path.
        GetXLSLocation = pProgmgr.GetFunctionParam(ApConfig.ConfigNodeName, FUNCTIONNAME, ExcelLocation)
        Dim FieName As String
        FieName = pProgmgr.GetFunctionParam(ApConfig.ConfigNodeName, FUNCTIONNAME, ExcelFilename)
        ' The default file name depends on which parameter was asked for:
        ' "RegressionCalculator.xls" for EXCELDOCNAME, and "FF.xls" for any other name.
        If FieName = "" Then
            If ExcelFilename = "EXCELDOCNAME" Then
                FieName = "RegressionCalculator.xls"
            Else
                FieName = "FF.xls"
            End If

        End If
        'Try to be generic.  Need to handle three conditions
        'A FULL PATH, Relative to the exe path or relative to the MXD

        'First, try to form a path to the exe path, and open that relative path.
        On Error Resume Next
        ' On Error Resume Next above makes any error in this probing silent, so the function
        ' returns whatever was last assigned. An empty location resolves to the application folder
        ' plus the file name.
        If GetXLSLocation = "" Then
            ' Form the path to the exe path, and chech to see if there is a file there.
            exePath = ApHydro.ApConfig.AppPath
            exePath = IIf(Right(exePath, 1) = "\", exePath, exePath & "\")
            exePath = exePath & FieName
            GetXLSLocation = exePath

        Else
            ' A configured location that exists as given is returned unchanged. Otherwise it is
            ' tried relative to the application folder, for example "Data\Calc.xls" under C:\Tools
            ' becomes C:\Tools\Data\Calc.xls. If that is also missing, the result falls back to
            ' the application folder plus the file name, which OnClick checks again.
            If Trim(Dir$(GetXLSLocation)) = "" Then
                tempPath = ApHydro.ApConfig.AppPath
                tempPath = IIf(Right(tempPath, 1) = "\", tempPath, tempPath & "\")
                If Trim(Dir$(tempPath & GetXLSLocation)) = "" Then
                    ' We cound not find it, just go back to the full path
                    GetXLSLocation = tempPath & FieName
                Else
                    GetXLSLocation = tempPath & GetXLSLocation
                End If


            End If

        End If


    End Function
End Class
