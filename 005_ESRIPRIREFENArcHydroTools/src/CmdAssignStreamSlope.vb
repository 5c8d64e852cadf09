Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports System
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

''' <summary>
''' Command that works in ArcMap/Map/PageLayout
''' </summary>
<Guid("779bcbf7-2763-475a-9c9d-9991ae0c3c54"), _
 ClassInterface(ClassInterfaceType.None), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdAssignStreamSlope")> _
Public Class CmdAssignStreamSlope
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        'Required for ArcGIS Component Categories.
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        'Required for ArcGIS Component Categories.
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal, giving a key like HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
    ''' <summary>
    ''' This must equal the Guid attribute on the class, since both identify the same COM class.
    ''' </summary>
    Public Const ClassId As String = "779bcbf7-2763-475a-9c9d-9991ae0c3c54"
    Public Const InterfaceId As String = "c36f434f-47b3-4cae-8f8f-6ee01f7a8354"
    Public Const EventsId As String = "d1dabd74-27ff-471d-b582-4efdc736cd62"
    ' ===== define variables: ===========================================================
    Private m_application As IApplication
    ' ===================================================================================
    Public Sub New()

        Try

            m_category = "Arc Hydro Tools"    'localizable text 
            m_caption = "Assign Stream Slope"   'localizable text 
            m_message = Me.GetType.ToString     'localizable text
            m_toolTip = Me.GetType.ToString     'localizable text
            m_name = Me.GetType.Name       'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

        Catch ex As Exception
            ' Errors while setting captions are only traced, so construction still succeeds.
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub


#Region "Overriden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' With no hook, m_application stays Nothing and m_enabled keeps its default.
        If Not hook Is Nothing Then

            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap (currently there is no Stream Slope for Arc view)
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pApLayers As ApLayers
        Dim sErrMsg As String
        Try


            ' Stop when the framework is not loaded. The XML configuration is initialised from the
            ' registry on first use.
            If ApHydro.ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) = False Then Return
            If Not ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") Then  'create configfile if it has not been created yet
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")    'get config data from registry
            End If
            '----- Make sure Document is saved -----------------
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then
                Exit Sub
            End If
            ' Bit 2 of the debug level turns on this log line. For example, level 3 logs it and
            ' level 1 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" + CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If
            'Need to check the layers in this function 
            Dim sMsg As String = ""
            Dim fnr As Integer
            Dim startElevation As Double = 10000.0
            Dim dropElevation As Double = 10.0
            ' FindLayersR returns 0 when the layers are found, 1 when the user cancels and 2 on an
            ' exception. It writes the numbers from the form back through its ByRef arguments, so
            ' 10000 and 10 remain only when the form text is not numeric.
            fnr = FindLayersR(pApLayers, startElevation, dropElevation, sMsg)
            ' Only 0 continues. A cancel leaves quietly, and any other result shows the message
            ' that FindLayersR put in sMsg.
            If fnr = 0 Then
            ElseIf fnr = 1 Then
                Exit Sub
            Else
                ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                Exit Sub
            End If

            Dim drainLine As ApLayer
            ' These tag names must match the ones created in FindLayersR, or the lookups find no
            ' layer or field.
            drainLine = pApLayers.GetApLayerByTagName("Stream")
            pFeatureClass = CType(drainLine.pLayer, IFeatureLayer).FeatureClass
            Dim fnodefield As ApField = drainLine.Fields.GetApFieldByTagName("FROMNODE")
            Dim tnodefield As ApField = drainLine.Fields.GetApFieldByTagName("TONODE")

            Dim pStartDFieldTN As ApField = drainLine.Fields.GetApFieldByTagName("FROMELEV")
            Dim pDropDFieldTN As ApField = drainLine.Fields.GetApFieldByTagName("TOELEV")

            'Creating CancelTracker to pass back to the operation and a ProgressDialog to pass to Track Cancel
            Dim pTrackCancel As ITrackCancel = New CancelTracker
            Dim pProDlgFact As IProgressDialogFactory = New ProgressDialogFactory
            ' The dialog is created with the same tracker that is passed to the operation, so its
            ' enabled Cancel button can signal the running calculation.
            Dim pProDlg As IProgressDialog2 = CType(pProDlgFact.Create(pTrackCancel, 0), IProgressDialog2)

            'Basic Setup for the Progress Dialog 
            With pProDlg
                .Description = "Assigning stream slopes..."
                .Title = m_caption
                .Animation = esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            'Prepare the parameters to pass to the operation
            Dim pGPMessages As IGPMessages = Nothing

            ' This call reports failure through sErrMsg rather than by throwing, and an empty
            ' string is treated as success below.
            Try
                ArcHydroOp.AssignStreamSlope(pFeatureClass, fnodefield.Name, tnodefield.Name, pStartDFieldTN.Name, pDropDFieldTN.Name, startElevation, dropElevation, pTrackCancel, pGPMessages, sErrMsg)
            Finally
                ' The dialog is hidden before either result message box is shown.
                pProDlg.HideDialog()
            End Try
            pTrackCancel = Nothing

            If sErrMsg <> "" Then
                MsgBox(sErrMsg, MsgBoxStyle.OkOnly, m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            End If
        Catch ex As Exception
            ' On an exception, the COM reference to the feature class is released and the
            ' message is shown.
            If Not pFeatureClass Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub
    '-------------------------------------------------------------------------------
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef startElevation As Double, ByRef dropElevation As Double, ByRef sMsg As String) As Integer

        Dim fnr As Integer = 0  'function result.   0=OK 1="Cancel" 
        Dim pApLayer As ApLayer
        Dim pCApField As ApField
        Dim iUseCustForm As Integer = 1 'true
        Dim sT As String

        Try

            Dim pApApp As ApApplication = ApConfigWork.apProgMgr
            ' The caller passes Nothing, so a new collection is built on each click.
            If cApLayers Is Nothing Then cApLayers = New ApLayers
            '630-3. Create ApLayer
            pApLayer = cApLayers.Create("Stream", True, ApLayer.ApLayerType.tLayerFeature, ApLayer.ApLayerCreation.cLayerCreateFeatureClass, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            Dim pTApFields As ApFields = pApLayer.Fields

            ' FROMNODE and TONODE are integer fields that must already exist on the stream layer.
            pCApField = pTApFields.Create("FROMNODE", ApField.ApFieldMustExist.fMustExist, esriFieldType.esriFieldTypeInteger)
            pTApFields.Add(pCApField, pCApField.TagName)
            pCApField = pTApFields.Create("TONODE", ApField.ApFieldMustExist.fMustExist, esriFieldType.esriFieldTypeInteger)
            pTApFields.Add(pCApField, pCApField.TagName)
            ' FROMELEV and TOELEV are double fields that are created when they are missing, so the
            ' operation has somewhere to write.
            pCApField = pTApFields.Create("FROMELEV", ApField.ApFieldMustExist.fMustExistOrCreate, esriFieldType.esriFieldTypeDouble)
            pTApFields.Add(pCApField, pCApField.TagName)
            pCApField = pTApFields.Create("TOELEV", ApField.ApFieldMustExist.fMustExistOrCreate, esriFieldType.esriFieldTypeDouble)
            pTApFields.Add(pCApField, pCApField.TagName)

            cApLayers.Add(pApLayer, pApLayer.TagName)
            ' ---- ask user to set the layer with FORM   ----------------
            '------ 630-5.Set form ------------
            Dim frmMsgTitle As String = m_caption
            Dim frmCaption As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim fileName As String = ApConfig.getExePath + ApConfigAHT.helpFileName
            Dim frmMsg As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1   'true
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1 'true
            ' 630-4, create form, set form.has main Layer, set form.General Layers, set form.extra layers
            Dim frm As ApForm = Nothing

            ' iUseCustForm is always 1 here, so a FormAssignStreamSlope is always created and
            ' iUseDescName stays 1.
            If iUseCustForm = 0 Then
                frm = Nothing
                ' 631-2.Set form

            Else
                frm = New FormAssignStreamSlope
                ' 631-3. Set the general layers and extra layers
                If iUseCustForm = 1 Then
                    iUseDescName = 1    'true 
                Else
                    iUseDescName = 0    'false
                End If
            End If

            ' 630 Find layers. Check member layer and general layers
            ' If frm is given then it will pop up the form.

            fnr = ApConfig.FindApLayers(cApLayers, frmCaption, sMsg, _
            frmMsgTitle, fileName, frmMsg, iVerify, iUseCustForm, nCols, _
            iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, frm, 1)


            ' Cancelling the form returns 1 whatever FindApLayers returned, and the caller exits
            ' without a message.
            If frm.bCancelled Then
                fnr = 1
                Return fnr
            End If
            With CType(frm, FormAssignStreamSlope)
                sT = .txtStartElevation.Text
                ' Non-numeric text leaves the value unchanged. For example, "abc" keeps the
                ' caller's 10000.
                If IsNumeric(sT) Then
                    startElevation = CDbl(sT)
                End If
                sT = .txtElevationDrop.Text
                If IsNumeric(sT) Then
                    dropElevation = CDbl(sT)
                End If

            End With

        Catch ex As Exception
            ' Any exception becomes result 2, and the caller shows this message prefixed with
            ' "FindLayers,-192".
            fnr = 2
            sMsg = "FindLayers,-192 " + ex.Message
        Finally
        End Try
        Return fnr
    End Function
#End Region

End Class
