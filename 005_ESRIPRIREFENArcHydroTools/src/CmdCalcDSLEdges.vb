' Adds an ArcMap command that calculates downstream length for edge features of the current
' geometric network. OnCreate stores the application hook, enables the command only under ArcMap
' and loads ArcHydroTools.xml once; OnClick depends on that stored hook. On click it finds the
' Utility Network Analysis extension and its current network, then shows a modal dialog built on
' that network. It wraps each chosen edge layer with a LENGTHDOWN double field and passes the
' layers and the chosen length field to ArcHydroOp.CalculateLengthDownstreamForEdges behind a
' cancelable progress dialog. The outer Finally closes the form and refreshes the view on every
' exit.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.esriSystem


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

'''-----------------------------------------------------------------------------
'''Description:     This command executes Calculate length downstream for edges Tool
'''------------------------------------------------------------------------------
<Guid("28ec99ed-868a-495a-a770-032a707ea9b5"), _
 ClassInterface(ClassInterfaceType.None), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdCalcDSLEdges")> _
 Public Class CmdCalcDSLEdges
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' Create mxcommand registry entry. 
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Shadows Sub RegisterFunction(ByVal registerType As Type)
        ' Invoked during COM registration with this class's Type, whose GUID comes from the Guid
        ' attribute above.
        ArcGISCategoryRegistration(registerType)
    End Sub
    ''' Unregister mxcommand registry entries.
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Shadows Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal in String.Format, so a GUID of 28ec99ed-868a-... becomes
        ' HKEY_CLASSES_ROOT\CLSID\{28ec99ed-868a-...}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registering the CLSID in the MxCommands category is what lets ArcMap list this command;
        ' the unregistration routine below removes the same key.
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
    Public Const ClassId As String = "28ec99ed-868a-495a-a770-032a707ea9b5"
    Public Const InterfaceId As String = "17aa56f9-3f0f-4d92-bd05-f611f2f3e6d0"
    Public Const EventsId As String = "7a49c7b8-7db9-4d2c-9246-8a4d63377e8f"
    ''' <summary>
    ''' Assigned only in OnCreate; OnClick passes it to ApConfig.init and FindExtensionByCLSID, so
    ''' it stays Nothing if OnCreate got no hook.
    ''' </summary>
    Dim m_application As IApplication

    Public Sub New()
        MyBase.New()

        Try
            ' BaseCommand reads these fields for the user interface, and m_caption doubles as the
            ' title of every message box; m_name follows the class name.
            m_category = "Arc Hydro Tools"
            m_caption = "Calculate Length Downstream for Edges"
            m_message = "Calculate downstream length for edges"
            m_toolTip = "Calculate Length Downstream for Edges"
            m_name = Me.GetType.Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            Me.m_application = hook
            ' IMxApplication is implemented by ArcMap, so any other host leaves the command
            ' disabled.
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If m_enabled Then

                ' The XMLLoaded guard makes this a one-time load, shared by every command that
                ' checks the same file name.
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")

            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        Dim frmtest As FormCalcLengthDSEdges = Nothing
        Try
            ' Repeated so a click still works if the configuration was not loaded at create time;
            ' otherwise the guard skips it.
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            ' Bit test on the debug level: 2 or 3 (binary 10, 11) writes the log line, while 1 or
            ' 4 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then _
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)


            Dim pUID As UID = New UIDClass
            pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
            ' The extension is located by its ProgID; a Nothing result means it is not loaded in
            ' this session.
            Dim pNetwAnalysisExtens As INetworkAnalysisExt = m_application.FindExtensionByCLSID(pUID)
            If pNetwAnalysisExtens Is Nothing Then
                MsgBox("NetworkAnalysisExt is not loaded!", , m_caption)
                Exit Sub
            End If
            'verify current network setting
            Dim pGeomNetwork As IGeometricNetwork
            ' Zero networks and a Nothing current network get the same message; because these Exit
            ' Sub statements sit inside the Try, the outer Finally still runs.
            If pNetwAnalysisExtens.NetworkCount > 0 Then
                'use the current network
                pGeomNetwork = pNetwAnalysisExtens.CurrentNetwork
                'verify current network works?
                If pGeomNetwork Is Nothing Then
                    MsgBox("No current network found, please add a network and try again!!", , m_caption)
                    Exit Sub
                End If
            Else
                MsgBox("No current network found, please add a network and try again!!", , m_caption)
                Exit Sub
            End If


            frmtest = New FormCalcLengthDSEdges(pGeomNetwork)
            ' ShowDialog is modal, so the form's list and combo box are read only after the user
            ' closes it.
            frmtest.ShowDialog()

            If frmtest Is Nothing Then
                Exit Sub
            End If
            If frmtest.bCancelled = True Then
                ' Clearing the reference makes the Finally block skip Close for a cancelled
                ' dialog.
                frmtest = Nothing
                Exit Sub
            End If

            Dim pLayers As New ApLayers()
            For i As Integer = 0 To frmtest.lstEdgeLayers.SelectedItems.Count - 1
                Dim sEdgeLayerAlais As String = frmtest.lstEdgeLayers.SelectedItems(i)
                ' Should this alias lookup return Nothing, the next line raises a
                ' NullReferenceException that the outer Catch shows in a message box.
                Dim pFLayer As IFeatureLayer = ApConfigAHT.ReturnLayerByFeatureClassAliasName(ApConfig.pMap, sEdgeLayerAlais)
                Dim pFClass As IFeatureClass = pFLayer.FeatureClass
                Dim pApLayer As New ApLayer
                pApLayer.pLayer = DirectCast(pFLayer, ILayer)
                pApLayer.Name = pFClass.AliasName
                Dim pApFields As ApFields = pApLayer.Fields
                Dim pApFldLengthDown As ApField = pApFields.Create("LENGTHDOWN", ApFramework.ApField.ApFieldMustExist.ApNo, esriFieldType.esriFieldTypeDouble)
                pApFields.Add(pApFldLengthDown, pApFldLengthDown.TagName)
                pLayers.Add(pApLayer, pApLayer.Name)
            Next
            ' Every loop pass adds one layer, so this triggers only when nothing was selected in
            ' the list.
            If pLayers.Count = 0 Then
                MsgBox("No edge layers have been found", , m_caption)
                Exit Sub
            End If

            Dim sLengthField As String = frmtest.cboLengthField.Text


            'run the function with a progress bar 
            Dim pTrackCancel As ITrackCancel = New CancelTrackerClass
            Dim pProgressDialogFact As IProgressDialogFactory = New ProgressDialogFactoryClass()
            ' The dialog shares the tracker that is passed to the calculation, so its Cancel
            ' button reaches the operation through pTrackCancel.
            Dim pProgressDlg As IProgressDialog2 = pProgressDialogFact.Create(pTrackCancel, 0)
            pProgressDlg.Description = "Calculating length downstream for edges..."
            pProgressDlg.Title = m_caption
            pProgressDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressDlg.CancelEnabled = True
            Dim pRetGpMsg As IGPMessages = Nothing

            Dim sErr As String
            Dim iErrorCode As Integer
            ' The inner Finally hides the progress dialog even if the calculation throws; the
            ' exception then goes to the outer Catch.
            Try
                ArcHydroOp.CalculateLengthDownstreamForEdges(pLayers, sLengthField, iErrorCode, pTrackCancel, pRetGpMsg, sErr)
            Finally
                pProgressDlg.HideDialog()
            End Try
            pTrackCancel = Nothing
            ' Success depends only on sErr; in Visual Basic a Nothing string compares equal to "",
            ' so sErr left Nothing also reports success.
            If sErr <> "" Then
                MsgBox(sErr, , m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", , m_caption)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , m_caption)
        Finally
            If frmtest IsNot Nothing Then
                frmtest.Close()
                frmtest = Nothing
            End If
            ' Runs on every exit, including cancel and the early Exit Sub paths, so the view is
            ' redrawn even when nothing was calculated.
            ApConfig.pDoc.ActiveView.Refresh()

        End Try
    End Sub

End Class
