' Adds an ArcMap command that levels a DEM from a raw DEM and a Lake layer. On click it checks the
' framework, the configuration, the saved document and the Spatial Analyst license. FindLayersR
' then collects the RawDEM, Lake and LevelDEM layers, plus a fill field and an elevation offset,
' through FormLevelDEM. OnClick passes those inputs, an integer factor from ArcHydroTools.xml and
' the DEM's z-unit factor to ArcHydroOp.LevelDEM under a progress dialog. It then opens the
' LevelDEM output, adds it to the map and applies its symbology. OnCreate must run before OnClick,
' because it stores the application object that OnClick uses.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Windows.Forms

Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports System.IO

Imports System.Runtime.InteropServices


''' <summary>
''' The three GUID constants and the ProgId give this command its COM identity, so changing any of
''' them makes ArcMap see a different component.
''' </summary>
<ComClass(CmdLevelDEM.ClassId, CmdLevelDEM.InterfaceId, CmdLevelDEM.EventsId), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdLevelDEM")> _
Public Class CmdLevelDEM
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "c227004d-e4d1-4919-bf00-58ff76892cab"
    Public Const InterfaceId As String = "59063434-8cd4-4ccc-8266-291963c7cd3d"
    Public Const EventsId As String = "26036e49-7d2d-49b6-a7bb-df60b8fbe22a"
#End Region

    ''' <summary>
    ''' Set only by OnCreate when the hook is not null; it is passed to the framework check and the
    ''' saved-document check in OnClick.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration of the assembly, so the class lands in the ArcMap commands
    ''' category and can be placed on toolbars.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub
    ''' <summary>
    ''' The doubled braces in the format string emit literal braces, so a GUID g becomes the key
    ''' HKEY_CLASSES_ROOT\CLSID\{g}.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

#End Region

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    '
    Public Sub New()
        ' Any exception while setting the BaseCommand fields is written to trace output instead of
        ' stopping COM creation.
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Level DEM"
            m_message = Me.GetType().ToString
            m_toolTip = Me.GetType().ToString

            m_name = Me.GetType().Name

        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ' BaseCommand
    ' overrides the OnCreate interface 
    ' enables this command only in ArcMap
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' A null hook leaves the enabled flag at whatever BaseCommand already holds, because only
        ' a non-null hook is examined.
        If Not hook Is Nothing Then
            m_application = hook
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If (m_enabled = False) Then Exit Sub

        End If
    End Sub

    ' BaseCommand
    ' runs when the user clicks the corresponding menu item or toolbar button for this command
    Public Overrides Sub OnClick()

        Try

            ' The command stops if the framework is not loaded or the document fails the saved
            ' check; ArcHydroTools.xml is initialized here on first use.
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString()) Then
                Exit Sub
            End If
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then
                Exit Sub
            End If
            ' Only bit 2 of the debug level turns on this log line: a level of 3 or 6 logs it,
            ' while 1 or 4 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" + CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If

            Dim sSAMessage As String

            'Check for Spatial Analyst extension
            Call RasterHelper.CheckSpatialAnalystLicense(sSAMessage)
            ' Any text returned by the license check is shown and ends the command before any
            ' layers are gathered.
            If sSAMessage <> "" Then
                MsgBox(sSAMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim sMsg As String = ""
            Dim cApLayers As ApLayers
            Dim sFillFieldName As String
            Dim dFillElevOffset As Double
            Dim iFindL_Result As Integer = FindLayersR(cApLayers, sFillFieldName, dFillElevOffset, sMsg)

            ' Only eFunctionSuccess continues. A cancelled form exits with no message, and any
            ' other result, including the failure from FindLayersR's exception handler, shows
            ' sMsg.
            Select Case iFindL_Result
                Case eFunctionResult.eFunctionSuccess
                Case eFunctionResult.eFunctionCancel
                    Exit Sub
                Case Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                    Exit Sub
            End Select

            Dim pMouseCursor As IMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            Dim iTotFound As Integer
            Dim iIntFactor As Long 'Long Integer value

            'IntegerFactor is read from the SinkEvaluation parameters in ArcHydroTools.xml
            Dim sIntFactor As String = ApConfigWork.pApProgMgr.GetFunctionParam("ArcHydroTools.xml", "SinkEvaluation", "IntegerFactor", "", "")
            ' An empty IntegerFactor becomes 1000 here, and the IsNumeric test below also turns
            ' non-numeric text into 1000. So "250" gives 250, while both "" and "x" give 1000.
            sIntFactor = CStr(IIf(sIntFactor = "", 1000, sIntFactor))

            iIntFactor = If(IsNumeric(sIntFactor), CLng(sIntFactor), 1000L)

            ' sSAMessage goes to this call and then to LevelDEM, and whatever text it holds after
            ' both calls stops the command before the output is added.
            Dim dZFactor As Double = GDBHelper.ReturnZUnitFactor(CType(CType(cApLayers.GetApLayerByTagName("RawDEM").pLayer, IRasterLayer).Raster, IGeoDataset), ApConfigWork.apProgMgr.pMap, sSAMessage)

            ' A fill field chosen as None, in any case and with any padding (for example " none
            ' "), reaches LevelDEM as an empty name.
            If Trim(UCase(sFillFieldName)) = "NONE" Then
                sFillFieldName = ""
            End If

            'Progressbar
            '*********************************************************************
            Dim pCancelTracker As ESRI.ArcGIS.esriSystem.ITrackCancel = New CancelTracker()
            ' The dialog is built on the same pCancelTracker that LevelDEM receives, so the Cancel
            ' button enabled below reaches the operation through that tracker.
            Dim proBar As ESRI.ArcGIS.Framework.IProgressDialog2 = New ESRI.ArcGIS.Framework.ProgressDialogFactory().Create(pCancelTracker, 0)
            proBar.Description = "Leveling DEM..."
            proBar.Title = m_caption
            proBar.Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
            proBar.CancelEnabled = True

            ' HideDialog sits in Finally so the progress window closes even when LevelDEM throws;
            ' the exception then reaches the outer handler's message box.
            Try
                ArcHydroOp.LevelDEM(cApLayers, _
                     iIntFactor, _
                     sFillFieldName, _
                     dZFactor, _
                     dFillElevOffset, iTotFound, pCancelTracker, Nothing, sSAMessage)
            Finally
                proBar.HideDialog()
            End Try
            pCancelTracker = Nothing
            '*****************************************************

            If sSAMessage <> "" Then
                MsgBox("Level DEM: " + sSAMessage, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            Dim pApLayer As ApLayer
            Dim pNewRasterDataset As IRasterDataset
            ' The LevelDEM entry built in FindLayersR supplies the output path and the layer name
            ' used to open, add and symbolize the new raster.
            pApLayer = cApLayers.GetApLayerByTagName("LevelDEM")
            Dim pGpUtility2 As IGPUtilities2 = New GPUtilities
            pNewRasterDataset = pGpUtility2.OpenRasterDatasetFromString(pApLayer.FullDataPathFC)
            Call ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pNewRasterDataset, pApLayer.Name, False, False)
            Call ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLayer, False)

            MsgBox(m_caption + " successfully completed.", MsgBoxStyle.OkOnly, m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)

        End Try

    End Sub
    ''' <summary>
    ''' Builds the layer list, shows FormLevelDEM through FindApLayers and returns one of three
    ''' results: FindApLayers' own result, eFunctionCancel if the form was cancelled, or
    ''' eFunctionFailure with sMsg set on an exception. The fill field and offset are written only
    ''' on the path that reads the form.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, _
                                ByRef fillFieldName As String, _
                                ByRef dFillElevOffset As Double, _
                                 ByRef sMsg As String) As Integer

        Dim iNumNeeded As Integer = 0


        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim iUseCustForm As Integer = 1
        '-20140707-
        Dim DlgLevelDem As FormLevelDEM
        Try

            Dim pProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr


            ' OnClick passes a list that was never set, so a new one is created here; a list that
            ' is passed in is extended instead.
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If
            pApLayer = cApLayers.Create("RawDEM", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)


            pApLayer = cApLayers.Create("Lake", True)


            ' On Lake, FILLELEV may be absent but LEVELELEV must exist; both are double fields.
            With pApLayer.Fields
                pApField = .Create("FILLELEV", ApField.ApFieldMustExist.moptional, esriFieldType.esriFieldTypeDouble)
                .Add(pApField, pApField.TagName)

                pApField = .Create("LEVELELEV", ApField.ApFieldMustExist.mRequired, esriFieldType.esriFieldTypeDouble)
                .Add(pApField, pApField.TagName)

            End With

            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' LevelDEM is the output, marked as creatable rather than as an existing dataset the
            ' user must pick.
            pApLayer = cApLayers.Create("LevelDEM", False)
            pApLayer.CanCreate = ApLayer.ApLayerCreation.ApCanCreate
            cApLayers.Add(pApLayer, pApLayer.TagName)


            Dim titleTxt As String = m_caption
            Dim sConfigNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim helpFileName As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim helpFileChapter As String = m_caption
            Dim iVerify As Integer = 1

            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100

            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8

            Dim iUseDescName As Integer = 1
            Dim userForm As ApForm = Nothing

            ' iUseCustForm is 1 here, so FormLevelDEM is always built and iUseDescName stays 1.
            Select Case iUseCustForm
                Case 0  'No Dialog at all
                    userForm = Nothing

                Case Else  'Level DEM dialog
                    userForm = New FormLevelDEM
                    If iUseCustForm = 1 Then
                        iUseDescName = 1
                    Else
                        iUseDescName = 0
                    End If
            End Select

            iNumNeeded = ApConfig.FindApLayers(cApLayers, sConfigNodeName, sMsg, _
                                               titleTxt, helpFileName, helpFileChapter, _
                                               iVerify, iUseCustForm, nCols, _
                                               iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, _
                                               userForm, 1)


            If Not userForm Is Nothing Then
                If userForm.bCancelled Then

                    iNumNeeded = eFunctionResult.eFunctionCancel
                    FindLayersR = iNumNeeded
                    Exit Function
                End If
            End If

            ' The form is read only after FindApLayers returns. Its combo text becomes the fill
            ' field, and an offset of "1.5" gives 1.5 while a blank or "abc" gives 0.
            DlgLevelDem = userForm
            fillFieldName = DlgLevelDem.cboFillField.Text
            Dim sElevOffset As String = DlgLevelDem.txtFillElevOffset.Text
            If IsNumeric(sElevOffset) Then
                dFillElevOffset = CDbl(sElevOffset)
            Else
                dFillElevOffset = 0
            End If
            '-20140707-End

        Catch ex As Exception
            iNumNeeded = eFunctionResult.eFunctionFailure
            sMsg = "FindLayers,-192 " + ex.Message
        Finally
            ' Only the local reference is cleared here; the form object is not closed by this
            ' code.
            DlgLevelDem = Nothing
        End Try
        FindLayersR = iNumNeeded
    End Function

End Class
