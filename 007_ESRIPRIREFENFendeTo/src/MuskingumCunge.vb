' Adds an ArcMap command that fills Muskingum-Cunge and kinematic wave channel parameters on a
' river feature class. OnCreate keeps the application hook and the help topic. OnClick checks that
' the document is saved and the configuration loads, then MuskingumParamWp declares the River
' layer and its required fields and resolves them through apProgMgr. MuskingumParamWk then shows
' frmMuskingumParam and writes the entered values into each feature from the layer's cursor inside
' one edit operation. m_map and m_activeview are set in OnClick and read by the later methods, so
' OnClick must run first. Results and errors travel back to OnClick, which displays them, through
' the ByRef exMessage string.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.PRIREFEN.ApFramework.frmHydroParamWp
Imports ESRI.PRIREFEN.ApFramework


<ComClass(MuskingumCunge.ClassId, MuskingumCunge.InterfaceId, MuskingumCunge.EventsId)> _
Public Class MuskingumCunge
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "D2C81AA5-23BD-4C72-BB0C-2BBFB1C94E3E"
    Public Const InterfaceId As String = "5EB404CE-3203-4049-B446-E01971508E7E"
    Public Const EventsId As String = "B81B4C8C-CD83-4980-BDA6-A8304C6338D7"
#End Region
    'local variables
    Private m_app As IApplication
    ''' <summary>
    ''' m_doc, m_map and m_activeview are read again from m_app on every click, so they follow
    ''' whichever map has focus at that moment.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApUtilsGen

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Public Sub New()
        m_hmsFunctions = New HMSFunctions
        m_utilsGen = New ApUtilsGen
    End Sub

    ''' <summary>
    ''' The hook is kept as the IApplication that later supplies the document and the status bar.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Muskingum-Cunge and Kinematic Wave Parameters"
        m_message = "Muskingum-Cunge and Kinematic Wave Parameters"     ' localizable text
        m_name = m_category + "_" + m_caption   ' unique id, non-localizable (e.g. "MyCategory.MyCommand")
        m_toolTip = m_caption
        ' Loading the configuration here gives helpFileName and the config lookup below their
        ' values when the command is created. OnClick loads it again before each run.
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "MuskingumCunge", apProgMgr.GetResString(ApConfigWork.ApKeyConstants.appUIHelpTopic), "", "")
        ' An empty configured topic falls back to the caption.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        ' The value left in m_helpTopic is this fixed string. MuskingumParamWp turns its spaces
        ' into underscores to build the help anchor.
        m_helpTopic = "Muskingum Cunge and Kinematic Wave Parameters"

    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            Dim strMessage As String = ""

            ' The command only runs against a saved document; otherwise the user is told and
            ' nothing changes.
            If Not apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                strMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(strMessage, vbInformation, m_caption)
                Exit Sub
            End If
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                strMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(strMessage, vbInformation, m_caption)
                Exit Sub
            End If
            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor
            m_mousecursor.SetCursor(2)

            ' MuskingumParamWp reports through strMessage. Empty means nothing to show, the
            ' NormalRun debug level text means a silent cancel, and anything else, including the
            ' success text, is shown.
            MuskingumParamWp(strMessage)
            If Not strMessage = "" Then
                ' The sentinel is compared as text because MuskingumParamWk stores the DebugLevels
                ' value into a String.
                If Not strMessage = CStr(DebugLevels.edbgDebugNormalRun) Then MsgBox(strMessage, vbInformation, m_caption)
                Exit Sub
            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, m_caption)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Builds the input definition: a River feature layer with six fields, where HYDROID must be a
    ''' non-null integer and the other five must be numeric doubles. The tag names given here are
    ''' the ones MuskingumParamWk looks up, so renaming one on either side breaks the lookup.
    ''' </summary>
    Private Sub MuskingumParamWp(ByRef exMessage As String)
        Try
            'define needed streamline parameters
            Dim pApLayers As New ApLayers, pApLayer As ApLayer, aplayerrs As ApFields, pApField As ApField
            pApLayer = pApLayers.Create("River", True, ApLayer.ApLayerType.apFeatureLayer)

            aplayerrs = pApLayer.Fields
            pApField = aplayerrs.Create("HYDROID", ApField.ApFieldMustExist.apNonNull, esriFieldType.esriFieldTypeInteger)
            ' Each field is keyed by its TagName in the collection.
            aplayerrs.Add(pApField, pApField.TagName) 'add field object of class ApField to ApFields object
            pApField = aplayerrs.Create("CHNWIDTH", ApField.ApFieldMustExist.apNumeric, esriFieldType.esriFieldTypeDouble)
            aplayerrs.Add(pApField, pApField.TagName)
            pApField = aplayerrs.Create("CHNSDSLP", ApField.ApFieldMustExist.apNumeric, esriFieldType.esriFieldTypeDouble)
            aplayerrs.Add(pApField, pApField.TagName)
            pApField = aplayerrs.Create("CHNMANN", ApField.ApFieldMustExist.apNumeric, esriFieldType.esriFieldTypeDouble)
            aplayerrs.Add(pApField, pApField.TagName)
            pApField = aplayerrs.Create("CHNSHAPEMUSK", ApField.ApFieldMustExist.apNumeric, esriFieldType.esriFieldTypeDouble)
            aplayerrs.Add(pApField, pApField.TagName)
            pApField = aplayerrs.Create("CHNSHAPEKINE", ApField.ApFieldMustExist.apNumeric, esriFieldType.esriFieldTypeDouble)
            aplayerrs.Add(pApField, pApField.TagName)

            ' assign created fields for ApLayer
            pApLayer.Fields = aplayerrs
            pApLayers.Add(pApLayer, pApLayer.TagName)
            Dim xpTmp As ApFramework.dCollection
            Dim argcoll As New dCollection
            ' Each argument is keyed by a resource string, so GetApLayersByCollection can find it
            ' by its role.
            argcoll.Add(m_caption, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.appUITitle))
            ' The help reference joins the help file path, "::/", the manual page and an anchor
            ' made from m_helpTopic with spaces replaced by underscores. For example, "Muskingum
            ' Cunge and Kinematic Wave Parameters" becomes
            ' "#Muskingum_Cunge_and_Kinematic_Wave_Parameters".
            argcoll.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/" & "GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), apProgMgr.GetResString(ApConfigWork.ApKeyConstants.appUIHelpFile))
            argcoll.Add(m_helpTopic, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.appUIHelpTopic))
            argcoll.Add(ApConfigBasic.ProgDebugLevel, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.appDebugLevel))
            argcoll.Add(m_map.Name, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.appAPMapDocument))
            argcoll.Add(HMSConfig.HMSConfigNodeName, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.appConfigNodeName))
            ' The result holds the resolved layers at index 0 and, when those are Nothing, an
            ' ApError at index 1.
            xpTmp = apProgMgr.GetApLayersByCollection(pApLayers, argcoll)
            If xpTmp Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!" : Exit Sub
            Else
                pApLayers = xpTmp.GetValue(0)
                'check if exMessage is set
                If pApLayers Is Nothing Then
                    Dim pError As ApError = xpTmp.GetValue(1)
                    If Not pError Is Nothing Then
                        ' If both the layers and the error are Nothing, exMessage stays empty and
                        ' OnClick shows nothing.
                        exMessage = pError.Message() : Exit Sub
                    End If
                Else
                    MuskingumParamWk(pApLayers, exMessage)
                End If

            End If

        Catch ex As Exception
            ' Exceptions here are shown directly, and exMessage is left as it was.
            MsgBox(ex.Message, vbInformation, "MuskingumParamWp")
        End Try

    End Sub
#Region "Code"
    ''' <summary>
    ''' The function returns a value only from the exception path; the normal outcome goes through
    ''' exMessage.
    ''' </summary>
    Public Function MuskingumParamWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        Dim pPBar As IStepProgressor
        Dim pCursor As ICursor = Nothing
        Dim pFeatCur As IFeatureCursor = Nothing
        Try
            Dim iRiverFID As Long
            Dim iWidthFld As Long, iSlopeFld As Long, iNFld As Long
            Dim iShpMuskFld As Long, iShpKineFLd As Long
            Dim j As Long
            Dim pStatusBar As IStatusBar
            Dim pApLayer As ApLayer = apLayers.GetApLayerByTagName("River")

            Dim pRiverFlowLayer As IFeatureLayer = pApLayer.pLayer
            Dim pRiverFlowFC As IFeatureClass = pRiverFlowLayer.FeatureClass
            ' Refreshes the field indexes against this feature class, so the .index values read
            ' below point at its columns.
            pApLayer.Fields.UpdateFieldsIndex(pRiverFlowFC)
            Dim w_dResult As Double, s_dResult As Double, n_dResult As Double
            iRiverFID = pApLayer.Fields.GetApFieldByTagName("HYDROID").index
            iWidthFld = pApLayer.Fields.GetApFieldByTagName("CHNWIDTH").index
            iSlopeFld = pApLayer.Fields.GetApFieldByTagName("CHNSDSLP").index
            iNFld = pApLayer.Fields.GetApFieldByTagName("CHNMANN").index
            iShpMuskFld = pApLayer.Fields.GetApFieldByTagName("CHNSHAPEMUSK").index
            iShpKineFLd = pApLayer.Fields.GetApFieldByTagName("CHNSHAPEKINE").index
            Dim pField As IField
            Dim iMuskShapeDomain As ICodedValueDomain
            Dim iKineticShapeDomain As ICodedValueDomain
            ' The coded-value domains of the two shape fields feed the form's combo boxes. They
            ' are later used to turn the chosen text back into a stored code.
            pField = pRiverFlowFC.Fields.Field(iShpMuskFld)
            iMuskShapeDomain = pField.Domain

            pField = pRiverFlowFC.Fields.Field(iShpKineFLd)
            iKineticShapeDomain = pField.Domain
            ' Any form left open from an earlier run is closed before a new modal one is shown.
            ' ShowDialog blocks until the user dismisses it.
            If Not HMSMuskingumForms.MuskingumForm Is Nothing Then HMSMuskingumForms.MuskingumForm.Close()
            HMSMuskingumForms.MuskingumForm = New frmMuskingumParam(iKineticShapeDomain, iMuskShapeDomain)
            HMSMuskingumForms.MuskingumForm.ShowDialog()

            If HMSMuskingumForms.MuskingumForm Is Nothing Then exMessage = DebugLevels.edbgDebugNormalRun : Exit Function
            ' A dismissed or cancelled form sets the NormalRun sentinel, so OnClick ends without a
            ' message.
            If HMSMuskingumForms.MuskingumForm.m_bok = False Then exMessage = DebugLevels.edbgDebugNormalRun : Exit Function

            ' Non-numeric or blank text leaves the result at 0, but the loop checks IsNumeric
            ' again before writing, so such a field is left untouched on every feature. For
            ' example, width "12.5" writes 12.5, while an empty slope box leaves CHNSDSLP as it
            ' was.
            If IsNumeric(HMSMuskingumForms.MuskingumForm.txtwidth.Text) Then w_dResult = HMSMuskingumForms.MuskingumForm.txtwidth.Text
            If IsNumeric(HMSMuskingumForms.MuskingumForm.txtSlope.Text) Then s_dResult = HMSMuskingumForms.MuskingumForm.txtSlope.Text
            If IsNumeric(HMSMuskingumForms.MuskingumForm.txtN.Text) Then n_dResult = HMSMuskingumForms.MuskingumForm.txtN.Text
            Dim bUsedSelection As Boolean, pSelectionSet As ISelectionSet, nSelectedFeatures As Long
            Dim rtncode As Long
            ' A non-zero return cancels the run. The loop below reads features from pFeatCur and
            ' uses nSelectedFeatures as filled by this call.
            rtncode = m_hmsFunctions.GetSelectionFeatureLayer(pRiverFlowLayer, pFeatCur, nSelectedFeatures, pSelectionSet, bUsedSelection)
            If Not rtncode = 0 Then
                exMessage = "Could not get the selection set for " & pApLayer.Name & ",Operation cancelled!"
                Exit Function
            End If

            pStatusBar = m_app.StatusBar
            pPBar = pStatusBar.ProgressBar
            pPBar.Show()
            ' The range is set only for more than one feature, and stepping below uses the same
            ' test, so a single-feature run shows the bar without progress.
            If nSelectedFeatures > 1 Then
                pPBar.MaxRange = nSelectedFeatures
                pPBar.MinRange = 0
                pPBar.Message = "Assigning Muskingum Parameters."
                pPBar.StepValue = 1
                pPBar.Position = 0
            End If
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Assigning Muskingum Parameters.."
            'start editing
            Dim pDataset As IDataset
            pDataset = pRiverFlowFC
            Dim pWorkspace As IWorkspace
            pWorkspace = pDataset.Workspace
            Dim pTrackCancel As ITrackCancel
            ' All feature writes happen in one edit operation. Aborting it and stopping editing
            ' without saving therefore discards every change made in this run.
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)
            ApConfigWork.Editor.StartEditing((pWorkspace))
            ApConfigWork.Editor.StartOperation()
            pTrackCancel = New CancelTracker

            j = 0
            m_mousecursor.SetCursor(2)
            Dim ipFtr As IFeature = pFeatCur.NextFeature

            ' The code looked up from the Muskingum shape combo text is held in
            ' KinematicShapeValue and written to CHNSHAPEMUSK. The kinematic combo's code, held in
            ' MuskingumShapeValue, goes to CHNSHAPEKINE. An empty code leaves the field unchanged.
            Dim KinematicShapeValue As String = HMSFunctions.ReturnCodedValueDomainCode2(HMSMuskingumForms.MuskingumForm.MuskingumShapeDomain, HMSMuskingumForms.MuskingumForm.cboMuskingumShape.Text)
            Dim MuskingumShapeValue As String = HMSFunctions.ReturnCodedValueDomainCode2(HMSMuskingumForms.MuskingumForm.KinematicShapeDomain, HMSMuskingumForms.MuskingumForm.cboKinematicShape.Text)
            While Not (ipFtr Is Nothing)
                j = j + 1
                ' On cancel the edits are rolled back and exMessage stays empty, so the run ends
                ' silently.
                If pTrackCancel.Continue = False Then
                    ApConfigWork.Editor.AbortOperation()
                    ApConfigWork.Editor.StopEditing(False)
                    HMSMuskingumForms.MuskingumForm.Close()
                    HMSMuskingumForms.MuskingumForm = Nothing
                    Exit Function
                End If
                Dim vAttrValueRs As Object = ipFtr.Value(iRiverFID)
                ' A single null HydroID aborts the whole run, rolling back features already stored
                ' earlier in the loop.
                If IsDBNull(vAttrValueRs) Then
                    exMessage = "Null HydroID found for " & pApLayer.AliasName & " layer!"
                    ApConfigWork.Editor.AbortOperation()
                    ApConfigWork.Editor.StopEditing(False)
                    HMSMuskingumForms.MuskingumForm.Close()
                    HMSMuskingumForms.MuskingumForm = Nothing
                    Exit Function
                End If
                If IsNumeric(HMSMuskingumForms.MuskingumForm.txtwidth.Text) Then ipFtr.Value(iWidthFld) = w_dResult
                If IsNumeric(HMSMuskingumForms.MuskingumForm.txtSlope.Text) Then ipFtr.Value(iSlopeFld) = s_dResult
                If IsNumeric(HMSMuskingumForms.MuskingumForm.txtN.Text) Then ipFtr.Value(iNFld) = n_dResult
                If Not KinematicShapeValue = "" Then ipFtr.Value(iShpMuskFld) = KinematicShapeValue
                If Not MuskingumShapeValue = "" Then ipFtr.Value(iShpKineFLd) = MuskingumShapeValue
                ' Store writes the feature within the open edit operation, and the cursor advances
                ' only after it.
                ipFtr.Store()
                ipFtr = pFeatCur.NextFeature
                If nSelectedFeatures > 1 Then
                    pPBar.Step()
                    pPBar.Message = "Assigning Muskingum Parameters" & j & ".." & " Hit Esc to Cancel"
                End If
            End While
            ' The form is closed only after the loop because the loop reads its text boxes for
            ' every feature.
            HMSMuskingumForms.MuskingumForm.Close()
            HMSMuskingumForms.MuskingumForm = Nothing

            ' stop editing and release cursors
            ApConfigWork.Editor.StopOperation("")
            ' Edits are saved only after the loop finishes without a cancel or an error.
            ApConfigWork.Editor.StopEditing(True)
            ' ReAssignSelectionSet is called only when bUsedSelection is False, with the selection
            ' set returned by GetSelectionFeatureLayer.
            If bUsedSelection = False Then
                m_hmsFunctions.ReAssignSelectionSet(m_map, pRiverFlowLayer, pSelectionSet)
            End If
            ' This success text is non-empty and is not the sentinel, so OnClick shows it.
            exMessage = m_caption & " successfully completed."
        Catch ex As Exception
            ' Edits are discarded only if editing is still active, since the failure may come
            ' before StartEditing or after StopEditing.
            If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            ' The full exception text is shown here and also reaches the caller through the ByRef
            ' argument.
            exMessage = ex.ToString
            MsgBox(exMessage, MsgBoxStyle.Information, "MuskingumParamWk")
            Return exMessage
        Finally
            ' pPBar is Nothing when the failure comes before the status bar is read, hence the
            ' check.
            If Not pPBar Is Nothing Then
                pPBar.Hide()
            End If
            m_activeview.Refresh()
            If Not pFeatCur Is Nothing Then
                ' The feature cursor is released explicitly so the underlying COM object is freed
                ' now rather than at garbage collection.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

    End Function

#End Region
End Class
