' Adds an ArcMap command that defines drainage boundaries from drainage-area polygons and a DEM,
' writing boundary polygons and a connectivity layer. OnCreate keeps the application hook and
' enables the command only in ArcMap. OnClick loads the framework and ArcHydroTools.xml, requires
' a saved document, and gets the matched layers from FindLayersR without a parameter form. It
' reads two optional integer limits from the configuration, keeping built-in defaults when they
' are missing or invalid. It then runs the operation behind a cancellable progress dialog and
' reports its message or success.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApHydro
Imports System.Windows.Forms

Imports System
Imports System.Runtime.InteropServices
Imports System.Diagnostics

''' <summary>
''' ComClass and ProgId make the command creatable by ArcMap through COM; the GUID constants below
''' are its fixed class, interface and events identities.
''' </summary>
<ComClass(CmdDrainageBoundaryDefinition.ClassId, CmdDrainageBoundaryDefinition.InterfaceId, CmdDrainageBoundaryDefinition.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDrainageBoundaryDefinition")> _
Public Class CmdDrainageBoundaryDefinition
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "fc66c9e9-12a8-49ae-a5ff-55b6a44acb3d"
    Public Const InterfaceId As String = "00952a79-9988-48c1-80c9-605fd87531c4"
    Public Const EventsId As String = "1b57a22b-11c2-4f8b-a9bf-459c3acdc41f"
#End Region

    ''' <summary>
    ''' Supplied by OnCreate and used by OnClick for the framework load and the saved-document
    ''' check.
    ''' </summary>
    Private m_application As IApplication

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration of the assembly and adds the command to ArcMap's command
    ''' category.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        '
        ' Required for ArcGIS Component Category Registrar support
        '
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        '
        ' Required for ArcGIS Component Category Registrar support
        '
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' The doubled braces put literal braces around the GUID, producing
    ''' HKEY_CLASSES_ROOT\CLSID\{guid} for MxCommands.Register.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Mirrors registration and removes the same key from the ArcMap command category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Sets the BaseCommand category, caption, message, tooltip and name; a failure is only traced.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try

            m_category = "Arc Hydro Tools" 'localizable text
            m_caption = "Drainage Boundary Definition"  'localizable text
            m_message = Me.GetType.ToString
            m_toolTip = Me.GetType.ToString 'localizable text 
            m_name = Me.GetType.Name 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only an IMxApplication hook enables the command; a Nothing hook changes nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim cApLayers As ApFramework.ApLayers
        Dim sMsg As String
        Dim retVal As Integer
        Dim sTemp As String

        Try
            'following code is needed to initialize the proper config file
            If Not ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then Exit Sub
            ' The configuration file is initialised only the first time; later clicks reuse the
            ' loaded XML.
            If Not XMLLoaded("ArcHydroTools.xml") Then
                initConfig("ArcHydroTools.xml", True, "Ap", ProgDebugLevel, "")
            End If
            ' The command stops here unless the map document is saved.
            If Not apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then Exit Sub
            'log to not clopber the existing log txt file
            If (ProgDebugLevel And 2) = 2 Then Call Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)

            sMsg = ""
            ' A return of 1 means the user cancelled and gives no message; any other non-zero
            ' value shows sMsg.
            retVal = FindLayersR(cApLayers, sMsg)
            If retVal <> 0 Then
                If retVal <> 1 Then
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                End If
                Exit Sub
            End If
            'Cancel Tracker for Search function gp
            Dim pTrackCancel As ITrackCancel = New CancelTracker
            Dim pStepProgressor As IStepProgressor
            Dim pProgressDlg As IProgressDialog2
            Dim pProgressDlgFactory As IProgressDialogFactory 'ESRI launches the progress dialog in a seperate thread

            'Set up a simple progress dialog
            pProgressDlgFactory = New ProgressDialogFactory
            ' The second argument is the parent window handle (0 means none); the dialog's Cancel
            ' button signals through pTrackCancel.
            pStepProgressor = pProgressDlgFactory.Create(pTrackCancel, 0)
            pProgressDlg = pStepProgressor 'Explicit Cast
            pProgressDlg.Description = "Generating drainage boundaries..."
            pProgressDlg.Title = m_caption
            pProgressDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressDlg.CancelEnabled = True

            Dim psMsg As String

            Dim maxPoly2LnFeats, maxFishDiv As Integer
            'check where that is stored..if it is stored into DrainageArea layer..then...only retrieve back
            maxPoly2LnFeats = 700000
            maxFishDiv = 500
            Try
                With apProgMgr
                    psMsg = .GetFunctionParam("ArcHydroTools.xml", "DrainageBoundaryDefinition", "MaxPolygonToLineFeatures", "", "")
                    ' The check CInt = CDbl accepts only whole numbers. "800000" is taken as is,
                    ' while "12.5" fails because CInt gives 12, so the default is kept. A value
                    ' too large for Integer makes CInt throw, and the empty Catch keeps the
                    ' default.
                    If IsNumeric(psMsg) AndAlso CInt(psMsg) = CDbl(psMsg) Then
                        maxPoly2LnFeats = CInt(psMsg)
                    End If
                End With
            Catch ee As Exception
            End Try
            Try
                With apProgMgr
                    ' Same rule as above for the fishnet divider: the default of 500 holds unless
                    ' the setting is a whole number that fits in Integer.
                    psMsg = .GetFunctionParam("ArcHydroTools.xml", "DrainageBoundaryDefinition", "FishnetDivider", "", "")
                    If IsNumeric(psMsg) AndAlso CInt(psMsg) = CDbl(psMsg) Then
                        maxFishDiv = CInt(psMsg)
                    End If
                End With
            Catch ee As Exception
            End Try


            Try
                ' Both limits are passed unchanged to the operation, and any message it returns
                ' comes back in sTemp.
                Call ArcHydroOp.DrainageBoundaryDefinition(cApLayers, ProgDebugLevel, pTrackCancel, Nothing, sTemp, maxPoly2LnFeats, maxFishDiv)
            Finally
                ' In Finally so the dialog closes even if the operation throws; the outer Catch
                ' then shows the error.
                pProgressDlg.HideDialog() 'Close dialog
            End Try
            pTrackCancel = Nothing
            pProgressDlg = Nothing
            ' A non-empty sTemp is shown in place of the success message.
            If sTemp <> "" Then
                MsgBox(sTemp, MsgBoxStyle.OkOnly, m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            End If


        Catch ex As Exception
            ' Any exception from setup or the operation ends in this message box.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Declares two input layers and two output layers with their fields and hands them to
    ''' FindApLayers without a custom form. It returns FindApLayers' result, or 2 with sMsg set when
    ''' an exception occurs.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApFramework.ApLayers, ByRef sMsg As String) As Integer

        '
        'needed xml entries 

        ' node type="input" key="DrainageArea" ltype="polygon"  
        '    'Drainage_Boundary
        '    Drainage	'	drainageid	'	Long	'	0	'	 
        '    Drainage	'	ispitted	'	Long	'	0	'	 
        ' node type="input" key="Dem" ltype="raster" - 
        'TAG ==Dem=GridArea=Grid area of the DEM cell "
        'node type="output" key="DrainageBoundary" ltype="polygon" 
        '    'Drainage_Boundary
        '    Drainage	'	drainageid	'	Long	'	0	'	 
        '    Drainage	'	minelev	'	Single	'	0	'	 
        '    Drainage	'	maxelev	'	Single	'	0	'	 
        '    Drainage	'	isincluded	'	Long	'	0	'	 
        '    Drainage	'	isdone	'	Long	'	0	'	 
        'node type="output" key="DrainageConn" ltype="polygon" - 
        '    'Drainage_Boundary
        '    Drainage	'	featureid	'	Long	'	0	'	 
        '    Drainage	'	featureid1	'	Long	'	0	'	 
        '    Drainage	'	featureid2	'	Long	'	0	'	 
        '    Drainage	'	connecttype	'	Long	'	0	'	 

        Dim cApLayer As ApFramework.ApLayer
        Dim cField As ApFramework.ApField

        Dim iFld As Integer
        Dim bRequestLayers As Boolean
        Dim lTicks As Long
        Dim pFormParam As ApFramework.ApForm
        Dim iUseCustForm As Integer
        Dim iUseDescName As Integer

        lTicks = Now.Ticks
        FindLayersR = 0
        bRequestLayers = False
        ' With iUseCustForm at 0, pFormParam stays Nothing and no parameter form is shown.
        iUseCustForm = 0

        Try
            With apProgMgr

                ' OnClick always passes an uninitialised variable, so a new layer set is built on
                ' every click.
                If cApLayers Is Nothing Then
                    bRequestLayers = True
                    cApLayers = New ApFramework.ApLayers
                End If

                'no=required.  DrainageArea 
                cApLayer = cApLayers.Create("DrainageArea", True) 'this is a ptr
                With cApLayer.Fields
                    ' HYDROID uses the iMustExist flag, while ISPITTED is optional, so matching
                    ' depends only on HYDROID being present.
                    cField = .Create("HYDROID", ApFramework.ApField.ApFieldMustExist.iMustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("ISPITTED", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                End With
                iFld = cApLayers.Add(cApLayer, cApLayer.TagName)

                'dem 
                cApLayer = cApLayers.Create("DEM", True) 'this is a ptr
                iFld = cApLayers.Add(cApLayer, cApLayer.TagName)
                'DrainageBoundary - output
                'this should be the same as in the pour point file in archydrotools..cmdPourPointDelineation
                cApLayer = cApLayers.Create("DrainageBoundary", False, ApFramework.ApLayer.ApLayerType.keyWord_None, ApFramework.ApLayer.ApLayerCreation.other)
                With cApLayer.Fields
                    ' All boundary output fields are optional, so an existing layer without them
                    ' is still accepted.
                    cField = .Create("HYDROID", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("MINELEV", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("MAXELEV", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("ISINCLUDED", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("ISDONE", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                End With
                iFld = cApLayers.Add(cApLayer, cApLayer.TagName)

                'drainageconn
                cApLayer = cApLayers.Create("DrainConn", False, ApFramework.ApLayer.ApLayerType.keyWord_Polygon, ApFramework.ApLayer.ApLayerCreation.other)
                With cApLayer.Fields
                    cField = .Create("FEATUREID", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("FEATUREID1", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("FEATUREID2", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("CONNECTTYPE", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                End With
                iFld = cApLayers.Add(cApLayer, cApLayer.TagName)

                'call into aphydro either using Form (aform) = botton
                iUseDescName = 1
                If iUseCustForm = 0 Then
                    pFormParam = Nothing
                Else
                    pFormParam = New ApUserForm
                    If iUseCustForm = 1 Then
                        iUseDescName = 1
                    Else
                        iUseDescName = 0
                    End If
                End If

                ' FindApLayers fills cApLayers from the configuration node for ArcHydroTools.xml,
                ' and its return code goes straight to OnClick.
                FindLayersR = ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, getExePath & ApConfigAHT.helpFileName, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, pFormParam, 1)

            End With
        Catch ex As Exception
            ' The exception text gets this prefix so OnClick shows it through ShowMessage.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
    End Function

End Class
