' Adds an ArcMap command that characterizes drainage boundaries by running the
' elevation–width–area characterization on a 3D line layer and writing the results to a polygon
' layer. OnCreate keeps the application hook and enables the command only inside ArcMap. OnClick
' first loads the framework and the ArcHydroTools.xml configuration and requires a saved document.
' It then calls FindLayersR, which describes the input and output layers and shows the custom
' parameter form. Finally it runs the operation behind a cancellable progress dialog. The layer
' set and the slice, z-factor, extrusion and overwrite values reach the operation only through
' FindLayersR's ByRef arguments.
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
''' ComClass and ProgId expose the command to COM so ArcMap can create it by its ProgId; the three
''' GUID constants below give its class, interface and events identities.
''' </summary>
<ComClass(CmdDrainageBoundaryCharacterization.ClassId, CmdDrainageBoundaryCharacterization.InterfaceId, CmdDrainageBoundaryCharacterization.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDrainageBoundaryCharacterization")> _
Public Class CmdDrainageBoundaryCharacterization
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "ef361a33-b427-41ea-97c1-300b9fad166f"
    Public Const InterfaceId As String = "fb3cb574-bd5d-42dc-b026-1cd10f9f12a9"
    Public Const EventsId As String = "c43a353b-c743-4a56-a1a9-3fb0261f949b"
#End Region

    ''' <summary>
    ''' Set in OnCreate and used by OnClick for the framework load and the saved-document check;
    ''' stays Nothing until ArcMap supplies a hook.
    ''' </summary>
    Private m_application As IApplication

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, so the command is added to the ArcMap command
    ''' category at that moment.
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
    ''' The doubled braces in the format string are escapes that put literal braces around the GUID,
    ''' giving the usual HKEY_CLASSES_ROOT\CLSID\{guid} key that MxCommands.Register files under
    ''' ArcMap commands.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Any exception while setting the BaseCommand caption fields is only traced, so construction
    ''' itself never fails.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try

            m_category = "Arc Hydro Tools" 'localizable text
            m_caption = "Drainage Boundary Characterization"  'localizable text
            m_message = Me.GetType.ToString
            m_toolTip = Me.GetType.ToString 'localizable text 
            m_name = Me.GetType.Name 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' With a Nothing hook, m_application stays Nothing and m_enabled keeps its earlier value.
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
        Dim fExtrusion, dSliceCount, dSliceIncrement, dZFactor As Double
        Dim bOverwrite As Boolean

        Dim sMsg As String
        Dim retVal As Integer
        Dim sTemp As String

        Try
            'following code is needed to initialize the proper config file
            If Not ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then Exit Sub
            If Not XMLLoaded("ArcHydroTools.xml") Then
                initConfig("ArcHydroTools.xml", True, "Ap", ProgDebugLevel, "")
            End If
            ' The command goes no further unless the map document is saved.
            If Not apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then Exit Sub
            'log to not clopber the existing log txt file
            If (ProgDebugLevel And 2) = 2 Then Call Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)

            sMsg = ""
            ' FindLayersR returns 0 to continue and 1 when the form was cancelled; any other value
            ' means failure, with its text in sMsg.
            retVal = FindLayersR(cApLayers, dSliceCount, dSliceIncrement, dZFactor, fExtrusion, bOverwrite, sMsg)
            If retVal <> 0 Then
                ' A cancel (1) ends the click quietly; only real failures show sMsg.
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
            ' The second argument is the parent window handle; 0 gives the dialog no owner.
            ' pTrackCancel wires its Cancel button to the operation.
            pStepProgressor = pProgressDlgFactory.Create(pTrackCancel, 0)
            pProgressDlg = pStepProgressor 'Explicit Cast
            pProgressDlg.Description = "Characterizing drainage boundaries..."
            pProgressDlg.Title = m_caption
            pProgressDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressDlg.CancelEnabled = True

            Try
                ' sTemp comes back by reference holding any message from the operation; the slice
                ' values arrive here exactly as FindLayersR parsed them.
                Call ArcHydroOp.ElevationWidthAreaCharacterization(cApLayers, ProgDebugLevel, pTrackCancel, Nothing, sTemp, dSliceCount, dSliceIncrement, dZFactor, fExtrusion, bOverwrite)
            Finally
                ' Placed in Finally so the dialog closes even when the operation throws; that
                ' exception then reaches the outer Catch and is shown.
                pProgressDlg.HideDialog() 'Close dialog
            End Try
            pTrackCancel = Nothing
            ' A non-empty sTemp is shown instead of the success message.
            If sTemp <> "" Then
                MsgBox(sTemp, MsgBoxStyle.OkOnly, m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the layer request, lets FindApLayers match layers and show the custom form, then
    ''' parses the form's text boxes into the ByRef parameters. It returns FindApLayers' result, 1
    ''' on cancel, or 2 with sMsg set when an exception occurs.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApFramework.ApLayers, ByRef sliceCount As Double, ByRef sliceIncrement As Double, ByRef zFactor As Double, _
                                 ByRef extrusion As Double, ByRef overwrite As Boolean, ByRef sMsg As String) As Integer

        '
        'needed xml entries 
        'node type="input" key="line3d" ltype="line" </entry> 
        '<entry name = "HYDROID" note="hydro ID" datatype="int" />
        '</node>"
        'node type="output" key="bndEWA" ltype="polygon" </entry> 
        '<entry name = "FEATUREID" note="common id like hydroid" datatype="int" />
        '<entry name = "BOTTOMELEV" note="bottom elevation" datatype="int" />
        '<entry name = "TOPELEV" note="top elevation" datatype="int" />
        '<entry name = "SLCELEV" note="slice'd elevation" datatype="int" />
        '<entry name = "SLCWIDTH" note="slice'd width" datatype="int" />
        '<entry name = "SLCAREA" note="slice'd area" datatype="int" />
        '<entry name = "CUMAREA" note="cumulative area up'stream" datatype="int" />
        '<entry name = "SLCPERIMETER" note="slice'd perimeter" datatype="int" />
        '</node>"

        Dim cApLayer As ApFramework.ApLayer
        Dim cField As ApFramework.ApField

        Dim iFld As Integer
        Dim bRequestLayers As Boolean
        Dim lTicks As Long
        Dim pFormParam As ApFramework.ApForm
        Dim pFormUI As FormDrainageBoundaryCharacterization
        Dim tempstr As String
        Dim iUseCustForm As Integer
        Dim iUseDescName As Integer

        lTicks = Now.Ticks
        FindLayersR = 0
        bRequestLayers = False
        iUseCustForm = 1

        Try
            With apProgMgr

                ' OnClick passes an uninitialised variable, so a new layer set is created on every
                ' click.
                If cApLayers Is Nothing Then
                    bRequestLayers = True
                    cApLayers = New ApFramework.ApLayers
                End If

                ' Input 3D line layer; HYDROID is marked Required_MustExist, so matching needs
                ' that field on the chosen layer.
                cApLayer = cApLayers.Create("Line3D", True) 'this is a ptr
                With cApLayer.Fields
                    cField = .Create("HYDROID", ApFramework.ApField.ApFieldMustExist.Required_MustExist)
                    iFld = .Add(cField, cField.TagName)
                End With
                iFld = cApLayers.Add(cApLayer, cApLayer.TagName)

                'bndEWA
                'this should be the same as in the pour point file in archydrotools..cmdPourPointDelineation

                cApLayer = cApLayers.Create("BndEWA", False, ApFramework.ApLayer.ApLayerType.keyWord_Polygon, ApFramework.ApLayer.ApLayerCreation.other)
                ' Every output field is Optional_MustExist, so the polygon layer is not rejected
                ' when one of these fields is absent.
                With cApLayer.Fields
                    cField = .Create("FEATUREID", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("BOTTOMELEV", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("TOPELEV", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("SLCELEV", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("SLCWIDTH", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("SLCAREA", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("CUMAREA", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                    cField = .Create("SLCPERIMETER", ApFramework.ApField.ApFieldMustExist.Optional_MustExist)
                    iFld = .Add(cField, cField.TagName)
                End With
                iFld = cApLayers.Add(cApLayer, cApLayer.TagName)

                'call into aphydro either using Form (aform) = botton
                iUseDescName = 1
                ' iUseCustForm is fixed at 1, so the custom form is always created and
                ' iUseDescName stays 1.
                If iUseCustForm = 0 Then
                    pFormParam = Nothing
                Else
                    pFormParam = New FormDrainageBoundaryCharacterization
                    If iUseCustForm = 1 Then
                        iUseDescName = 1
                    Else
                        iUseDescName = 0
                    End If
                End If

                ' The return value passes straight through to OnClick unless the cancel check
                ' below replaces it.
                FindLayersR = ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, getExePath & ApConfigAHT.helpFileName, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, pFormParam, 1)


                ' The form's cancel flag overrides any FindApLayers result with 1, so OnClick
                ' exits without a message.
                If pFormParam.bCancelled Then '>check to see they hit cancel button
                    FindLayersR = 1
                    Exit Function
                End If
                ' The cast to the concrete form type gives access to its controls.
                pFormUI = pFormParam

                ' These defaults survive any text that is not numeric. For example, a blank
                ' z-factor box leaves zFactor = 1 and a blank extrusion box leaves extrusion = 0.
                sliceCount = 0
                sliceIncrement = 0
                extrusion = 0
                zFactor = 1

                tempstr = pFormUI.txtExtrusion.Text
                If IsNumeric(tempstr) Then
                    extrusion = CDbl(tempstr)
                End If
                ' Only the selected mode is read and the other stays 0. For example, with the
                ' count option checked and "10" typed, the result is sliceCount = 10 and
                ' sliceIncrement = 0.
                If pFormUI.radSliceCount.Checked Then
                    'Retrieve the parameters
                    tempstr = pFormUI.txtSliceCount.Text
                    If IsNumeric(tempstr) Then
                        sliceCount = CDbl(tempstr)
                    End If
                Else 'radSliceIncrement
                    tempstr = pFormUI.txtSliceIncrement.Text
                    If IsNumeric(tempstr) Then
                        sliceIncrement = CDbl(tempstr)
                    End If
                End If

                tempstr = pFormUI.txtZFactor.Text
                If IsNumeric(tempstr) Then
                    zFactor = CDbl(tempstr)
                End If

                overwrite = pFormUI.chkOverwrite.Checked


            End With
        Catch ex As Exception
            ' The exception text gets this prefix so OnClick shows it via ShowMessage.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        Finally
            ' Runs on every path, including the early cancel exit, and clears the form reference.
            pFormUI = Nothing
        End Try
    End Function

End Class
