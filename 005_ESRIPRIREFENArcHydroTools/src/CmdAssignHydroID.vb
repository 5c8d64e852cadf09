' Adds an ArcMap command that writes HydroID values into layers and tables the user chooses.
' OnClick shows FormAssignHydroID as a modal dialog. It then turns each selected name into an
' ApLayer that requires an integer HYDROID field, looking for a feature layer first and a
' standalone table second. The form's radio buttons and chosen map go to ArcHydroOp.AssignHydroID,
' which runs under a cancellable progress dialog. The form is disposed on every exit, and the
' class-level field i serves as the loop counter in both loops of OnClick.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework


<ComClass(CmdAssignHydroID.ClassId, CmdAssignHydroID.InterfaceId, CmdAssignHydroID.EventsId)> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdAssignHydroID")> _
Public Class CmdAssignHydroID
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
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

    Public Const ClassId As String = "5ff8a5ca-e478-49a4-a54f-3b3060184f85"
    Public Const InterfaceId As String = "915f115e-f6ed-4cb1-b5e0-ffeddfba5015"
    Public Const EventsId As String = "b2d7f7c8-ffed-4bdc-8faf-657f473105b4"

    Private m_application As IApplication
    ''' <summary>
    ''' Shared by the layer loop and the map search in OnClick; it holds no state between clicks
    ''' that anything reads.
    ''' </summary>
    Dim i As Integer

    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"    'localizable text
            m_caption = "Assign HydroID"      'localizable text
            m_message = "Assign HydroID to feature classes"   'localizable text 
            m_toolTip = "Assign HydroID"       'localizable text
            m_name = MyBase.GetType.Name      'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Enables the command only for an IMxApplication hook, and loads the configuration XML once,
    ''' only when enabled.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
            If m_enabled AndAlso Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim oFrm As FormAssignHydroID
        Dim pProgDialog2 As IProgressDialog2 = Nothing

        Try
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1, True, "", Nothing)
            End If

            ' ShowDialog blocks until the user closes the form. On cancel the form is disposed and
            ' set to Nothing here, so the Finally block does not dispose it a second time.
            oFrm = New FormAssignHydroID(m_application)
            oFrm.ShowDialog()

            If oFrm Is Nothing Then Exit Sub
            If oFrm.bCancelled = True Then
                oFrm.Dispose()
                oFrm = Nothing
                Exit Sub
            End If

            Dim cApLayers As ApLayers = New ApLayers
            Dim sLayer As String
            ' Each selected name is matched first against feature class alias names in
            ' ApConfig.pMap, then against tables. A name that matches neither adds nothing and
            ' raises no message.
            For i = 0 To oFrm.lstLayers.SelectedItems.Count - 1
                sLayer = oFrm.lstLayers.SelectedItems(i)
                Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
                Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
                Dim pApLayer As ESRI.PRIREFEN.ApFramework.ApLayer
                Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
                Dim pField As ApField


                pFeatureLayer = ApConfigAHT.ReturnLayerByFeatureClassAliasName(ApConfig.pMap, sLayer)
                If pFeatureLayer IsNot Nothing Then
                    pFeatureClass = pFeatureLayer.FeatureClass
                    'if feature layer is not in the cApLayers yet
                    pApLayer = New ApFramework.ApLayer
                    pApLayer.pLayer = pFeatureLayer
                    pApLayer.Name = pFeatureClass.AliasName
                    pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.IsFeatureLayer
                    Dim pFields As ApFields = pApLayer.Fields
                    ' HYDROID is Must with an integer type, so AssignHydroID can write integer IDs
                    ' into it.
                    pField = pFields.Create("HYDROID", ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeInteger)
                    pFields.Add(pField, pField.TagName)
                    cApLayers.Add(pApLayer, pApLayer.Name)
                Else
                    pTable = ApConfigWork.apProgMgr.pUtils.GetpTable(ApConfig.pMap, sLayer, ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTAny, "")
                    If pTable IsNot Nothing Then
                        pApLayer = New ApFramework.ApLayer
                        pApLayer.pTable = pTable
                        pApLayer.Name = sLayer
                        pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.IsTable
                        Dim pFields As ApFields = pApLayer.Fields
                        pField = pFields.Create("HYDROID", ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeInteger)
                        pFields.Add(pField, pField.TagName)
                        cApLayers.Add(pApLayer, pApLayer.Name)
                    End If
                End If
            Next
            ' This covers both an empty selection and names that resolved to nothing; the Finally
            ' block still disposes the form.
            If cApLayers.Count = 0 Then
                MsgBox("No layers/tables have been found", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            Dim sIDfield As String
            ' Reads the UniqueID parameter of the AssignHydroID node in the configuration; an
            ' empty value falls back to "HydroID".
            sIDfield = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "AssignHydroID", "UniqueID", "", "")
            sIDfield = IIf(sIDfield = "", "HydroID", sIDfield)

            'for now UniqueID is always HydroID

            Dim bSelectedOnly As Boolean = oFrm.radSelected.Checked
            ' The radio buttons decide whether existing HydroID values are replaced and whether
            ' only selected features are processed.
            Dim bOverWriteExisting As Boolean = oFrm.radOverwriteYes.Checked

            ' The loop stops at the first map whose Name equals the combo text. If none matches,
            ' pMap keeps the last map it checked, and with no maps it stays Nothing.
            Dim sMap As String = oFrm.cboMap.Text
            Dim pMaps As ESRI.ArcGIS.Carto.IMaps = CType(m_application.Document, IMxDocument).Maps

            Dim pMap As ESRI.ArcGIS.Carto.IMap
            For i = 0 To pMaps.Count - 1
                pMap = pMaps.Item(i)
                If pMap.Name = sMap Then Exit For
            Next

            ' The tracker links the dialog's cancel button to AssignHydroID, which receives the
            ' same pTrackCancel.
            Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = New CancelTrackerClass
            pProgDialog2 = New ProgressDialogFactoryClass().Create(pTrackCancel, 0)
            With pProgDialog2
                .Description = "Assigning HydroIDs..."
                .Title = m_caption
                .Animation = esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            Dim sMsg As String
            ArcHydroOp.AssignHydroID(pMap, ApConfigWork.apProgMgr, cApLayers, "HydroID", bOverWriteExisting, bSelectedOnly, pTrackCancel, Nothing, sMsg)

            ' This is the normal-path hide; the Catch block hides the dialog when AssignHydroID
            ' throws.
            pProgDialog2.HideDialog()
            pTrackCancel = Nothing

            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)

        Catch ex As Exception
            ' pProgDialog2 starts as Nothing, so this hides the dialog only if it was already
            ' created when the exception occurred.
            If pProgDialog2 IsNot Nothing Then pProgDialog2.HideDialog()
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        Finally
            ' Runs on every exit, including the early Exit Sub calls after the form was shown, so
            ' the form is always released.
            If oFrm IsNot Nothing Then oFrm.Dispose()
            oFrm = Nothing
        End Try
    End Sub
End Class
