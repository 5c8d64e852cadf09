' Adds an ArcMap command that assigns unique integer IDs to the features or table rows the user
' picks. OnCreate enables the command only under ArcMap and loads ApUtilitiesConfig.xml if nothing
' has loaded it yet. OnClick then reads the ID field name from that configuration and shows
' frmAssignHydroID to collect the layers, map, selection scope and overwrite choice. It wraps each
' chosen layer or table in an ApLayer and hands the set to ApConfigUtils.AssignHydroID under a
' cancellable progress dialog. The elapsed time and any message from that call are reported in a
' message box.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem

<ComClass("fbb2a4c5-e5df-4330-9270-dc0f194731e8", "745deb19-c75f-4165-9dd7-732d41215c49", "0022fb30-3f19-4163-b2a7-2978c8010c20"), ProgId("ESRI.PRIREFEN.ApUtilities.ApAssignUniqueID")> Public Class ApAssignUniqueID
    Inherits BaseCommand
    ''' <summary>
    ''' <para>UIDs for this class</para>
    ''' </summary>
    Public Const ClassId As String = "fbb2a4c5-e5df-4330-9270-dc0f194731e8"
    ''' <summary>
    ''' These three constants must keep the same GUIDs as the ComClass attribute on the class.
    ''' </summary>
    Public Const InterfaceId As String = "745deb19-c75f-4165-9dd7-732d41215c49"
    Public Const EventsId As String = "0022fb30-3f19-4163-b2a7-2978c8010c20"

    Private m_application As IApplication

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces emit literal braces, so for this class the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{fbb2a4c5-e5df-4330-9270-dc0f194731e8}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the same key as registration, so exactly the entry added there is removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
    ''' <summary>
    ''' class constructor initializes the member variables.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_category = "ApUtilities" 'localizable text

            m_caption = "Assign UniqueID" 'localizable text.
            m_message = "Assign UniqueID to feature classes or tables" ' localized description
            m_toolTip = "Assign UniqueID" 'Localized text
            ' Taken from the runtime type, so the name is "ApAssignUniqueID".
            m_name = MyBase.GetType().Name ' unique id, nonlocalizable


        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
            ' Configuration is loaded only for an enabled command, and only when no earlier load
            ' has happened, so commands sharing the file load it once.
            If m_enabled Then
                If Not ApConfig.XMLLoaded("ApUtilitiesConfig.xml") Then
                    ApConfig.init(m_application, "ApUtilitiesConfig.xml", True, "ApU", "")
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
        Dim m_frmAssignHydroID As frmAssignHydroID
        Dim vStartTime As Long = Date.Now.Ticks
        Try

            ' Checked again so a click still works when nothing was loaded at creation, for
            ' example when hook was Nothing.
            If Not ApConfig.XMLLoaded("ApUtilitiesConfig.xml") Then
                ApConfig.init(m_application, "ApUtilitiesConfig.xml", True, "ApU", "")
            End If

            ' Bit test on the debug level: 2 or 3 writes this log line, while 1 or 4 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ApUtilitiesConfig.xml")), False, -1L, True, "")
            End If

            ' use configuration HydroID
            Dim vHYDROID As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ApUtilitiesConfig.xml"), "AssignHydroID", "UniqueID", "", "")
            ' An empty configured value falls back to "HydroID".
            vHYDROID = CStr(IIf(vHYDROID = "", "HydroID", vHYDROID))
            m_frmAssignHydroID = New frmAssignHydroID(m_application)

            m_frmAssignHydroID.IDFieldName = vHYDROID

            ' The dialog is modal, so every choice read below is final once it closes.
            m_frmAssignHydroID.ShowDialog()

            If m_frmAssignHydroID Is Nothing Then
                Exit Sub
            End If
            If m_frmAssignHydroID.bCancelled Then Exit Sub

            ' The field name typed in the dialog replaces the configured one for the rest of the
            ' run.
            vHYDROID = m_frmAssignHydroID.txtIDField.Text

            Dim pLayers As New ApLayers
            Dim i As Integer
            Dim sLayerName As String
            Dim pFeatLayer As IFeatureLayer
            Dim pFeatClass As IFeatureClass
            Dim pLayer As ApLayer
            Dim pTable As ITable
            Dim pField As ApField
            ' Each selected name is first matched as a feature layer by feature class alias and
            ' only then tried as a table; a name matching neither is skipped without notice.
            For i = 0 To m_frmAssignHydroID.lstLayers.SelectedItems.Count - 1
                sLayerName = CStr(m_frmAssignHydroID.lstLayers.SelectedItems(i))
                pFeatLayer = ApConfig.ReturnLayerByFeatureClassAliasName(ApConfig.pMap, sLayerName)
                If Not pFeatLayer Is Nothing Then
                    pFeatClass = pFeatLayer.FeatureClass
                    pLayer = New ApLayer
                    pLayer.pLayer = CType(pFeatLayer, ILayer)
                    pLayer.Name = pFeatClass.AliasName
                    pLayer.LayerType = ApLayer.ApLayerType.FeatureLayer
                    With pLayer.Fields
                        ' Each ApLayer gets an integer field definition tagged HYDROID with the
                        ' E_NOT must-exist flag, stored under its tag name.
                        pField = .Create("HYDROID", ApField.ApFieldMustExist.E_NOT, esriFieldType.esriFieldTypeInteger)
                        .Add(pField, pField.TagName)
                    End With
                    pLayers.Add(pLayer, pLayer.Name)
                Else
                    'is it a table?

                    pTable = ApConfigWork.apProgMgr.pUtils.GetpTable(ApConfig.pMap, sLayerName, esriDatasetType.esriDTAny, "")

                    If Not pTable Is Nothing Then
                        pLayer = New ApLayer
                        pLayer.pTable = pTable

                        pLayer.Name = sLayerName
                        pLayer.LayerType = ApLayer.ApLayerType.TableLayer
                        With pLayer.Fields
                            pField = .Create("HYDROID", ApField.ApFieldMustExist.E_NOT, esriFieldType.esriFieldTypeInteger)
                            .Add(pField, pField.TagName)
                        End With
                        pLayers.Add(pLayer, pLayer.Name)

                    End If
                End If
            Next i
            ' Nothing resolved, so the command stops here; the outer Finally still disposes the
            ' form.
            If pLayers.Count = 0 Then
                MsgBox("No layers/tables have been found", , m_caption)
                Exit Sub
            End If

            Dim message As String = ""

            Dim pMap As IMap = Nothing
            Dim bSelOnly As Boolean = m_frmAssignHydroID.radSelected.Checked
            Dim bOverWrite As Boolean = m_frmAssignHydroID.radOverwriteYes.Checked
            Dim sMapSelected As String = m_frmAssignHydroID.cboMap.Text
            Dim pMaps As IMaps
            pMaps = CType(m_application.Document, IMxDocument).Maps
            ' The loop stops at the first map whose name matches the combo text; if none matches,
            ' pMap keeps the last map, and an empty collection leaves it Nothing.
            For i = 0 To pMaps.Count - 1
                pMap = pMaps.Item(i)
                If pMap.Name = sMapSelected Then
                    Exit For
                End If
            Next
            Dim pTrackCancel As ITrackCancel = New CancelTracker

            ' The dialog and AssignHydroID share pTrackCancel, so pressing Cancel in the dialog
            ' reaches the assignment through that tracker.
            Dim opd As IProgressDialog2 = CType(New ProgressDialogFactoryClass().Create(pTrackCancel, 0), IProgressDialog2)
            opd.Description = "Assigning " & vHYDROID & "..."
            opd.Title = m_caption
            opd.Animation = esriProgressAnimationTypes.esriProgressSpiral
            opd.CancelEnabled = True
            ' Restarted here so the reported time covers only the assignment, not the time spent
            ' in the dialog.
            vStartTime = Date.Now.Ticks
            Try
                ApConfigUtils.AssignHydroID(pMap, ApConfigWork.apProgMgr, pLayers, vHYDROID, bOverWrite, bSelOnly, pTrackCancel, Nothing, message)
            Finally
                ' Hides the progress dialog even when the assignment throws; the exception then
                ' reaches the outer Catch.
                opd.HideDialog()
            End Try
            pTrackCancel = Nothing
            ' A non-empty message from AssignHydroID is shown in place of the success text;
            ' 10000000 is the number of .NET ticks in one second, the unit vStartTime was taken
            ' in.
            If (message) <> "" Then
                MsgBox(message & vbCrLf & "dt=" & ApConfigBasic.GetDSMsg(vStartTime, -1L, 10000000L, "0.00", "s"), , m_caption)
            Else
                MsgBox(m_caption & " successfully completed." & vbCrLf & "dt=" & ApConfigBasic.GetDSMsg(vStartTime, -1L, 10000000L, "0.00", "s"), , m_caption)
            End If


            Exit Sub

        Catch ex As Exception
            ' Any failure in lookup or assignment is shown under the command caption rather than
            ' passed back to ArcMap.
            MsgBox(ex.Message, , m_caption)
        Finally

            ' Finally runs on every exit, including the early returns and exceptions.
            If Not m_frmAssignHydroID Is Nothing Then
                m_frmAssignHydroID.Dispose()
                m_frmAssignHydroID = Nothing
            End If
        End Try
    End Sub
#End Region
End Class
