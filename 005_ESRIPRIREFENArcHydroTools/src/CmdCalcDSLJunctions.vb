' Adds an ArcMap command that calculates downstream length for junction features of the current
' geometric network. OnCreate keeps the hook, enables the command only under ArcMap and loads
' ArcHydroTools.xml once. On click it checks for the Utility Network Analysis extension and a
' current network, shows a modal junction dialog for that network, and gives each selected
' junction layer a LENGTHDOWN double field. Those layers and the chosen length field go to
' ArcHydroOp.CalculateLengthDownstreamForJunctions while a cancelable progress dialog is shown.
' The result or any exception text appears in a message box, and the Finally block closes the form
' and refreshes the active view.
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
'''Description:     This command executes Calculate length downstream for junctions Tool
'''------------------------------------------------------------------------------
<Guid("2128a224-1e77-4327-99bd-781a7e57f6f8"), _
 ClassInterface(ClassInterfaceType.None), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdCalcDSLJunctions")> _
 Public Class CmdCalcDSLJunctions
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' Create mxcommand registry entry. 
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Shadows Sub RegisterFunction(ByVal registerType As Type)
        ' Called with this class's Type when the assembly is registered for COM; the GUID it
        ' yields matches ClassId.
        ArcGISCategoryRegistration(registerType)
    End Sub
    ''' Unregister mxcommand registry entries.
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Shadows Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub


    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' "{{" and "}}" become literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{2128a224-...} with the GUID in its hyphenated form.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Adds the class to ArcMap's commands category; the matching unregistration routine below
        ' removes it.
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
    Public Const ClassId As String = "2128a224-1e77-4327-99bd-781a7e57f6f8"
    Public Const InterfaceId As String = "3d367d2f-2cbf-4ca5-a2fe-5d90ddeaeb62"
    Public Const EventsId As String = "024c9793-d088-4ee7-ac9e-f2c5196ca4a6"
    ''' <summary>
    ''' Set only by OnCreate and used for ApConfig.init in OnClick.
    ''' </summary>
    Dim m_application As IApplication

    Public Sub New()
        MyBase.New()

        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Calculate Length Downstream for Junctions"
            m_message = "Calculate downstream length for junctions"
            m_toolTip = "Calculate downstream length for junctions"
            m_name = Me.GetType.Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' A Nothing hook skips all of this, leaving m_application unset.
            Me.m_application = hook
            If TypeOf hook Is IMxApplication Then
                ' Only ArcMap implements IMxApplication, so the command is disabled in other
                ' hosts.
                m_enabled = True
            Else
                m_enabled = False
            End If

            If m_enabled Then

                ' Guarded so the configuration file is loaded only if no command has loaded it
                ' yet.
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")

            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        Dim frmtest As FormCalcLengthDSJunctions = Nothing
        Try
            ' Loads the configuration on click if it was not loaded when the command was created.
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            ' Logs only when bit 2 of ProgDebugLevel is set, e.g. level 6 (binary 110) logs and
            ' level 5 (101) does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then _
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)


            Dim pUID As UID = New UIDClass
            pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
            ' The extension is looked up through approgmgr.papp here rather than through
            ' m_application set in OnCreate.
            Dim pNetwAnalysisExtens As INetworkAnalysisExt = approgmgr.papp.FindExtensionByCLSID(pUID)
            If pNetwAnalysisExtens Is Nothing Then
                MsgBox("NetworkAnalysisExt is not loaded!", , m_caption)
                Exit Sub
            End If
            'verify current network setting
            Dim pGeomNetwork As IGeometricNetwork
            ' Both a zero network count and a Nothing current network stop the command; the outer
            ' Finally still refreshes the view on these exits.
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


            frmtest = New FormCalcLengthDSJunctions(pGeomNetwork)
            ' Modal call; the selected junction layers and the length field are read only after
            ' the dialog closes.
            frmtest.ShowDialog()

            If frmtest Is Nothing Then
                Exit Sub
            End If
            If frmtest.bCancelled = True Then
                ' With the reference cleared, Finally does not call Close on a cancelled form.
                frmtest = Nothing
                Exit Sub
            End If

            Dim pLayers As New ApLayers()
            For i As Integer = 0 To frmtest.lstJunctionLayers.SelectedItems.Count - 1
                Dim sJunctionLayerAlais As String = frmtest.lstJunctionLayers.SelectedItems(i)
                ' The list holds feature class alias names, resolved back to map layers here; a
                ' Nothing result makes the next line throw into the outer Catch.
                Dim pFLayer As IFeatureLayer = ApConfigAHT.ReturnLayerByFeatureClassAliasName(ApConfig.pMap, sJunctionLayerAlais)
                Dim pFClass As IFeatureClass = pFLayer.FeatureClass
                Dim pApLayer As New ApLayer
                pApLayer.pLayer = DirectCast(pFLayer, ILayer)
                pApLayer.Name = pFClass.AliasName
                Dim pApFields As ApFields = pApLayer.Fields
                ' Each junction layer gets its own LENGTHDOWN field definition of type double,
                ' added to its field collection under the field's tag name.
                Dim pApFldLengthDown As ApField = pApFields.Create("LENGTHDOWN", ApFramework.ApField.ApFieldMustExist.ApNo, esriFieldType.esriFieldTypeDouble)
                pApFields.Add(pApFldLengthDown, pApFldLengthDown.TagName)
                ' Layers are keyed by their feature class alias.
                pLayers.Add(pApLayer, pApLayer.Name)
            Next
            ' Because each loop pass adds a layer, this only fires when no junction layer was
            ' selected.
            If pLayers.Count = 0 Then
                MsgBox("No edge layers have been found", , m_caption)
                Exit Sub
            End If

            Dim sLengthField As String = frmtest.cboLengthField.Text


            'run the function with a progress bar 
            Dim pTrackCancel As ITrackCancel = New CancelTrackerClass
            Dim pProgressDialogFact As IProgressDialogFactory = New ProgressDialogFactoryClass()
            ' The progress dialog and the calculation share pTrackCancel, so pressing Cancel in
            ' the dialog is seen by the operation.
            Dim pProgressDlg As IProgressDialog2 = pProgressDialogFact.Create(pTrackCancel, 0)
            pProgressDlg.Description = "Calculating length downstream for junctions..."
            pProgressDlg.Title = m_caption
            pProgressDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressDlg.CancelEnabled = True
            Dim pRetGpMsg As IGPMessages = Nothing

            Dim sErr As String
            Dim iErrorCode As Integer
            ' Hiding the dialog in Finally keeps it from staying open when the calculation throws.
            Try
                ArcHydroOp.CalculateLengthDownstreamForJunctions(pLayers, sLengthField, iErrorCode, pTrackCancel, pRetGpMsg, sErr)
            Finally
                pProgressDlg.HideDialog()
            End Try
            pTrackCancel = Nothing
            ' An sErr of Nothing or "" both count as success, because Visual Basic compares a
            ' Nothing string as equal to "".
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
            ' Runs after every outcome, including cancel and error, so the map redraws with any
            ' values written.
            ApConfig.pDoc.ActiveView.Refresh()

        End Try
    End Sub

End Class
