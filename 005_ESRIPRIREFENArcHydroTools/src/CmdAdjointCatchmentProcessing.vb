' Adds an ArcMap command that derives adjoint catchments from an existing drainage line and
' catchment pair. OnCreate keeps the host application and enables the command only inside ArcMap.
' OnClick first calls FindLayersR, which declares the DrainageLine and Catchment inputs and the
' AdjointCatchment output, then lets the user match them to map layers. OnClick then adds two more
' definitions to the same ApLayers collection: a "_FS" table beside the catchments, and a
' DrainageLine_FS layer. It hands the whole collection to ArcHydroOp.AdjointCatchmentProcessing
' under a cancellable progress dialog, then symbolizes the AdjointCatchment result and refreshes
' the table of contents.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

<ComClass(CmdAdjointCatchmentProcessing.ClassId, CmdAdjointCatchmentProcessing.InterfaceId, CmdAdjointCatchmentProcessing.EventsId)> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdAdjointCatchmentProcessing")> _
Public Class CmdAdjointCatchmentProcessing
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM calls this during registration; the helper below adds the class to the ArcMap commands
    ''' category so it can be placed on toolbars.
    ''' </summary>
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
    ''' <summary>
    ''' The doubled braces in the format string produce literal braces, so the ClassId below gives
    ''' "HKEY_CLASSES_ROOT\CLSID\{515c1edb-3515-4429-8f9b-305f0ef4e954}".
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
    ''' These GUIDs feed the ComClass attribute and form the command's COM identity; changing them
    ''' leaves registry entries and saved toolbar references pointing at a class that no longer
    ''' exists.
    ''' </summary>
    Public Const ClassId As String = "515c1edb-3515-4429-8f9b-305f0ef4e954"
    Public Const InterfaceId As String = "e421c29e-206c-4024-938d-e3b27825b0e8"
    Public Const EventsId As String = "55c01531-a41d-4365-aced-f412d19e45f8"

    ''' <summary>
    ''' Set in OnCreate from the hook and passed to ApConfig.init in OnClick; it stays Nothing if
    ''' OnCreate received no hook.
    ''' </summary>
    Private m_application As IApplication

    ''' <summary>
    ''' Fills the BaseCommand text fields that ArcMap shows in customize dialogs and tooltips;
    ''' m_name becomes the runtime type name, here "CmdAdjointCatchmentProcessing".
    ''' </summary>
    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Adjoint Catchment Processing"
            m_message = "Determine adjoint catchments"
            m_toolTip = "Adjoint Catchment Processing"
            m_name = MyBase.GetType.Name

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Only an IMxApplication hook enables the command. The configuration XML is loaded here only
    ''' for an enabled command, so OnClick checks again before using it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
            ' XMLLoaded guards against initializing the shared configuration a second time when
            ' several commands are created.
            If m_enabled AndAlso Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If

        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim sMsg As String
        Dim iCode As Integer
        Dim sOpMsg As String

        Try
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Bit 2 of the debug level switches on logging. A level of 3 logs (3 And 2 = 2); a
            ' level of 1 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1, True, "", Nothing)
            End If

            sMsg = ""

            Dim cApLayers As ApLayers = New ApLayers
            ' A user cancel ends the command silently, and any other failure shows the message
            ' that FindLayersR returned. Later steps depend on the Catchment and AdjointCatchment
            ' entries this call resolves.
            iCode = FindLayersR(cApLayers, sMsg)
            If iCode <> enumFindLayer.Success Then
                If iCode = enumFindLayer.CancelledByUser Then
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(sMsg, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, 0, False, -1)
                    Exit Sub
                End If
            End If

            ' The output table is named after the resolved catchment layer, so a layer named
            ' "Catchment" gives "Catchment_FS". Copying TargetLocation places the table where the
            ' catchments live. Its FEATUREID and NEXTDOWNID fields are Must with an explicit
            ' integer type, because the table is created rather than found.
            Dim pCatchmentLayer As ApLayer = cApLayers.GetApLayerByTagName("Catchment")
            Dim lateralLayer As ApLayer = cApLayers.Create("Catchment_FS", False, ApLayer.ApLayerType.IsTable, ApLayer.ApLayerCreation.CreateInFeatureDataSet, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, False, pCatchmentLayer.Name & "_FS")
            lateralLayer.TargetLocation = pCatchmentLayer.TargetLocation
            Dim pFields As ApFields = lateralLayer.Fields
            Dim pField As ApField
            pField = pFields.Create("FEATUREID", ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeInteger)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeInteger)
            pFields.Add(pField, pField.TagName)

            Dim pUtil As ApUtilsGen = ApConfigWork.apProgMgr.pUtils
            Dim pTrackCancel As ITrackCancel
            Dim pApLayer As ApLayer
            Dim pContentsView As IContentsView
            ' The lateral table is built through the shared utilities before it is added to the
            ' collection under its tag "Catchment_FS".
            pUtil.CreateFeatureLayerFromApLayer(lateralLayer, Nothing, "OID", "SHAPE", Nothing, Nothing, Nothing, Nothing, "", 0, False)
            cApLayers.Add(lateralLayer, lateralLayer.TagName, True)
            'a difference of adjoint catchment versus catchment is that there are no featureid and nextdownid field
            Dim drainLayer As ApLayer = cApLayers.Create("DrainageLine_FS", True)
            ' Here both fields are LoadedMust and carry no type, because DrainageLine_FS is an
            ' existing layer and its fields are matched rather than created.
            pFields = drainLayer.Fields
            pField = pFields.Create("FEATUREID", ApField.ApFieldMustExist.LoadedMust)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.LoadedMust)
            pFields.Add(pField, pField.TagName)
            cApLayers.Add(drainLayer, drainLayer.TagName, True)

            ' The same tracker goes to both the dialog and the operation, so the dialog's cancel
            ' button reaches AdjointCatchmentProcessing through pTrackCancel.
            pTrackCancel = New CancelTrackerClass
            Dim pProgDialog2 As IProgressDialog2 = New ProgressDialogFactoryClass().Create(pTrackCancel, 0)
            With pProgDialog2
                .Description = "Generating Adjoint Catchments..."
                .Title = m_caption
                .Animation = esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            ' Finally hides the dialog even when the operation throws; the outer Catch then
            ' reports the exception.
            Try
                sMsg = ArcHydroOp.AdjointCatchmentProcessing(cApLayers, 0, pTrackCancel, Nothing, sOpMsg, "")
            Finally
                pProgDialog2.HideDialog()
            End Try
            pTrackCancel = Nothing

            ' A non-empty sOpMsg from the operation stops the command before symbology, so no
            ' half-made output is styled or reported as a success.
            If sOpMsg <> "" Then
                MsgBox(sOpMsg, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            ' The feature class is opened from its full data path, but the result is not kept;
            ' ApplySymbology then works from the ApLayer entry under the "AdjointCatchment" tag.
            Dim pGPUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            pApLayer = cApLayers.GetApLayerByTagName("AdjointCatchment")
            pGPUtilities.OpenFeatureClassFromString(pApLayer.FullDataPathFC)
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLayer, False)

            ' Selecting the first contents view and calling UpdateContents makes the new layer
            ' appear in the table of contents.
            Dim pDoc As IMxDocument = ApConfig.pDoc
            pContentsView = pDoc.ContentsView(0)
            pDoc.CurrentContentsView = pContentsView
            pDoc.UpdateContents()

            ' A non-empty return value from the operation replaces the success message, but only
            ' after the output has been symbolized and shown.
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Declares the layers the tool needs, each with the fields it must have, and resolves them
    ''' through ApConfig.FindApLayers. The function returns that call's enumFindLayer code. Any
    ''' exception becomes ErrWithMessage, with sMsg prefixed "FindLayers,-192". cApLayers is passed
    ''' ByRef and created when Nothing, so the caller always gets back the filled collection.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim iCode As Integer = enumFindLayer.Success

        Dim pApLayer As ApLayer
        Dim pField As ApField
        Dim iUseCustForm As Integer = 0

        Try
            Dim pProgWkMgr As ApProgworkMgr = ApConfigWork.apProgMgr

            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            ' DrainageLine and Catchment are existing inputs. LoadedMust fields must be present,
            ' Must fields are required, and OMITUP is LoadedOnly, so it is used only if the layer
            ' has it.
            pApLayer = cApLayers.Create("DrainageLine", True)

            Dim pFields As ApFields = pApLayer.Fields

            pField = pFields.Create("FROMNODE", ApField.ApFieldMustExist.LoadedMust)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TONODE", ApField.ApFieldMustExist.LoadedMust)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("GRIDID", ApField.ApFieldMustExist.LoadedMust)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("HYDROID", ApField.ApFieldMustExist.LoadedMust)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.LoadedMust)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("DRAINID", ApField.ApFieldMustExist.Must)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("OMITUP", ApField.ApFieldMustExist.LoadedOnly)
            pFields.Add(pField, pField.TagName)

            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("Catchment", True)
            pFields = pApLayer.Fields

            pField = pFields.Create("GRIDID", ApField.ApFieldMustExist.LoadedMust)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("HYDROID", ApField.ApFieldMustExist.LoadedMust)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.Must)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("OMITUP", ApField.ApFieldMustExist.LoadedOnly)
            pFields.Add(pField, pField.TagName)

            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' AdjointCatchment is the output, created as a feature layer in the feature dataset;
            ' all three of its fields are Must.
            pApLayer = cApLayers.Create("AdjointCatchment", False, ApLayer.ApLayerType.IsFeatureLayer, ApLayer.ApLayerCreation.CreateInFeatureDataSet)
            pFields = pApLayer.Fields
            pField = pFields.Create("GRIDID", ApField.ApFieldMustExist.Must)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("HYDROID", ApField.ApFieldMustExist.Must)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("DRAINID", ApField.ApFieldMustExist.Must)
            pFields.Add(pField, pField.TagName)

            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' The values below set the layer-selection dialog's title, help file and layout, and
            ' are passed by position to FindApLayers.
            Dim sFunctionName As String = m_caption
            Dim sNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFileName As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sFunctionDescription As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1

            Dim oDlg As ApForm = Nothing

            ' iUseCustForm is always 0 here, so oDlg stays Nothing and the list is filled with all
            ' available layers.
            If iUseCustForm = 0 Then
                oDlg = Nothing 'Nothing will fill the listbox with all available layers
            Else
                'only has the narrowed down list
                oDlg = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            'this uses dictionary CaseInsensitive so all matching is not case-sensitive
            'if layer required passed is empty, the oDlg = nothing and lst box will be filled by the passed cApLayers
            iCode = ApConfig.FindApLayers(cApLayers, sNodeName, sMsg, sFunctionName, sHelpFileName, sFunctionDescription, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, oDlg, 1)

        Catch ex As Exception
            ' Returning ErrWithMessage makes OnClick show sMsg instead of exiting silently.
            iCode = enumFindLayer.ErrWithMessage
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return iCode
    End Function
End Class
