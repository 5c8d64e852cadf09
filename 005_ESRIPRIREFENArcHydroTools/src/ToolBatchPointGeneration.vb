' Implements an ArcMap tool that turns a map click into a point feature in a BatchPoint feature
' class, with name, description and flag attributes taken from a dialog. Clicking the tool loads
' the ArcHydroTools.xml configuration if needed and resolves the BatchPoint layer through
' FindLayersR. Moving the mouse reports screen and map coordinates. Releasing the mouse draws a
' temporary graphic, resolves the layers again and calls ToolBatchPointGenerationWk, which shows
' the dialog, writes the feature inside an edit session and removes the graphic. FindLayersR
' declares the layer and field tag names that ToolBatchPointGenerationWk later looks up, so the
' two must stay in step.
Imports System
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ApFramework


''' <summary>
''' Exposed to COM under the ProgId below so ArcMap can create the tool; the three GUID constants
''' supply the class, interface and events identities.
''' </summary>
<ComClass(ToolBatchPointGeneration.ClassId, ToolBatchPointGeneration.InterfaceId, ToolBatchPointGeneration.EventsId), _
 System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroTools.ToolBatchPointGeneration")> _
Public NotInheritable Class ToolBatchPointGeneration
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, adding the class to the ArcMap commands
    ''' component category.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
    <System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
       <System.Runtime.InteropServices.ComVisibleAttribute(False)> _
       Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

    Private Shared sub ArcGISCategoryRegistration(ByVal registerType as Type)
        ' The doubled braces are literal braces around the GUID, giving a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{6623f51f-...}.
        Dim regKey As string = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Mirrors registration so unregistering removes the class from the same category key.
    ''' </summary>
    Private Shared sub ArcGISCategoryUnregistration(ByVal registerType as Type)
        Dim regKey As string = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "Class Constants"
    ''' <summary>
    ''' Referenced by the ComClass attribute above, so these strings become the COM identities of
    ''' the class, its interface and its events.
    ''' </summary>
    Public Const ClassId As String = "6623f51f-ff29-4e25-a3aa-9f632031949d" 'Do not modify the contents of this CONSTANT.
    Public Const InterfaceId As String = "fcb1ad8f-6de7-44b4-bb5a-b7b157f57b77" 'Do not modify the contents of this CONSTANT.
    Public Const EventsId As String = "af156550-32f0-43a9-91e9-480ed45d1c71" 'Do not modify the contents of this CONSTANT.
#End Region


#Region "Class Instance Declarations"
    ''' <summary>
    ''' Stored in OnCreate from the hook and passed to the configuration loader in OnClick.
    ''' </summary>
    private m_application As IApplication

    private m_helpTopic As String
#End Region


#Region "Constructor"
    public Sub New()
        MyBase.New()

        Try
            m_category = "Arc Hydro Tools" 'localizable text
            m_caption = "Batch Point Generation"  'localizable text 
            m_message = "Store a point in a batch point feature class" 'localizable text
            m_toolTip = "Batch Point Generation"
            m_name = Me.GetType.Name

            ' Bitmap and cursor come from embedded resources named after the class, e.g.
            ' ToolBatchPointGeneration.bmp and ToolBatchPointGeneration.cur.
            Dim sType As String = Me.GetType.Name & ".bmp"
            m_bitmap = New System.Drawing.Bitmap(Me.GetType, sType)

            m_cursor = New System.Windows.Forms.Cursor(Me.GetType, Me.GetType.Name & ".cur")

        Catch ex As Exception
            ' A missing resource is only traced, so the tool still loads with its caption,
            ' category and tooltip already set.
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub
#End Region

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this tool is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The application is kept for any non-null hook, but only an ArcMap host enables the
            ' tool.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Occurs when this tool is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim cApLayers As ApLayers
        Try

            ' Loads the configuration only when it is not already loaded, so later clicks reuse
            ' it.
            If Not ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Bit test on the debug level: level 3 gives 3 And 2 = 2 and logs, level 1 gives 0 and
            ' does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApHydro.ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            End If
            m_cursor = Cursors.Cross
            ' Resolving the layers here reports a missing or unmatched BatchPoint layer as soon as
            ' the tool is chosen, before any map click.
            GetLayers(cApLayers)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when a mouse button is pressed
    ''' </summary>
    ''' <param name="X">X</param>
    ''' <param name="Y">Y</param>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    ''' <summary>
    ''' Builds a fresh ApLayers on each call and lets FindLayersR fill it; the caller receives the
    ''' collection through ByRef whatever the result.
    ''' </summary>
    Private Sub GetLayers(ByRef cApLayers As ApLayers)
        cApLayers = New ApLayers
        Dim iRet As Integer
        Dim sMsg As String
        iRet = FindLayersR(cApLayers, sMsg)

        ' Status 0 and 1 pass silently; any other status, including 2 from an exception in
        ' FindLayersR, shows its message.
        If (iRet <> 0 AndAlso iRet <> 1) Then
            ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
            Return
        End If

    End Sub
    ''' <summary>
    ''' Occurs when the mouse pointer is moved
    ''' </summary>
    ''' <param name="X">X</param>
    ''' <param name="Y">Y</param>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try
            Dim pMapPoint As IPoint

            ' Converts the pixel position to map units through the current display transformation;
            ' a coordinate of 1234.5 is shown as 1234.500.
            pMapPoint = CType(ApConfigWork.apProgMgr.pMap, IActiveView).ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            ApConfigWork.apProgMgr.SetMsg(X & "," & Y & " MapPoint:" + Format(pMapPoint.X, "0.000") + "," + Format(pMapPoint.Y, "0.000"))
        Catch ex As Exception
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString + ", " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Occurs when a mouse button is released
    ''' </summary>
    ''' <param name="X">X</param>
    ''' <param name="Y">Y</param>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try
            Dim pMapPoint As IPoint
            ' Same conversion as OnMouseMove, so the point stored is the map location under the
            ' cursor at release.
            pMapPoint = CType(ApConfigWork.apProgMgr.pMap, IActiveView).ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            ApConfigWork.apProgMgr.SetMsg(X & "," & Y & " MapPoint:" + Format(pMapPoint.X, "0.000") + "," + Format(pMapPoint.Y, "0.000"))
            ' The graphic is named BatchPoint so the Finally block in ToolBatchPointGenerationWk
            ' can remove it by that name.
            ApConfigWork.apProgMgr.pUtils.AddGraphicPoint(pMapPoint, ApConfigWork.apProgMgr.pMap, 6, Nothing, 0, "BatchPoint", True, 0, True)

            Dim cApLayers As ApLayers
            ' Layers are resolved again on every release, so layer changes made since the tool was
            ' chosen are picked up.
            GetLayers(cApLayers)
            Dim lRet As Long
            Dim sMsg As String
            lRet = ToolBatchPointGenerationWk(cApLayers, pMapPoint, m_caption, sMsg)
            ' 0 (stored or cancelled) and 20000 end quietly; other codes, such as 20003 or -1,
            ' show the returned text or a generic message when it is empty.
            If (lRet = 0 OrElse lRet = 20000) Then
                Return
            Else
                If (sMsg = "") Then
                    MsgBox("Error occurred while generating Batch Point!", MsgBoxStyle.Information, m_caption)
                Else
                    MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                End If
                Return
            End If
        Catch ex As Exception
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString + ", " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Declares the BatchPoint point layer with five must-exist fields, then hands the declaration
    ''' to FindApLayers, which matches it against the configuration and returns the status code.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim t0 As Long
        t0 = Date.Now.Ticks
        FindLayersR = 0
        Dim iUseCustForm As Integer
        Try
            Dim pProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            Dim pApLayer As ApLayer
            Dim pApField As ApField
            ' Allows callers to pass Nothing; GetLayers passes a new collection, so this only
            ' matters for other callers.
            If cApLayers Is Nothing Then cApLayers = New ApLayers

            ' The tag BatchPoint is the key ToolBatchPointGenerationWk uses with
            ' GetApLayerByTagName.
            pApLayer = cApLayers.Create("BatchPoint", False, ApLayer.ApLayerType.Fc, _
                                    ApLayer.ApLayerCreation.Create _
                                    , Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            With pApLayer.Fields
                ' Fields are added under their tag names; lookups later go by tag, while the table
                ' column is found by each field's Name.
                pApField = .Create("NAME", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
                pApField = .Create("BATCHDONE", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("SNAPON", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("SRCTYPE", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pApField, pApField.TagName)
            End With

            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim sTitle As String
            Dim sXMLFile As String
            Dim sHelp As String
            Dim sCaption As String
            Dim iVerify, nCols As Integer
            Dim iGap, iMinInputWidth, iMinLabelWidth As Integer
            Dim iUseDescName As Integer

            ' Title, help path and layout values are passed straight to FindApLayers for any form
            ' it shows: one column, gap 5, minimum input width 100 and label width 60.
            sTitle = m_caption
            sXMLFile = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            sHelp = ApHydro.ApConfig.getExePath & ApConfigAHT.helpFileName
            sCaption = m_caption
            iVerify = 0
            nCols = 1
            iGap = 5
            iMinInputWidth = 100
            iMinLabelWidth = 60
            Dim dChar2Width As Double = 0.8
            iUseDescName = 1
            Dim pApForm As ApForm = Nothing

            ' With iUseCustForm 0 no form object is passed; 1 uses a custom form with descriptive
            ' names, and any other value uses one without them.
            If (iUseCustForm = 0) Then
                pApForm = Nothing
            Else
                pApForm = New ApUserForm
                If (iUseCustForm = 1) Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            FindLayersR = ApHydro.ApConfig.FindApLayers(cApLayers, sXMLFile, sMsg, sTitle, sHelp, sCaption, iVerify, iUseCustForm, _
                                    nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, _
                                        iUseDescName, pApForm, 1)

        Catch ex As Exception
            ' Any exception is reported as status 2, which GetLayers treats as a failure and
            ' displays with the FindLayers prefix.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " + ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 when the feature is stored or the dialog is cancelled, 20003 when the BatchPoint
    ''' layer has no feature layer, and -1 on an exception with errmessage set to its text.
    ''' </summary>
    Public Function ToolBatchPointGenerationWk(ByVal apLayers As ApLayers, ByVal ppoint As IPoint, ByVal title As String, ByRef errmessage As String) As Long
        Dim igpUtil2 As IGPUtilities2
        Dim fBatchPointGen As FormBatchPointGeneration = Nothing
        Try

            igpUtil2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
            Dim apLayer As ApLayer = apLayers.GetApLayerByTagName("BatchPoint")
            Dim pFCLayer As IFeatureLayer = CType(apLayer.pLayer, IFeatureLayer)

            ' Checked before any field lookup, since every later step reads from this layer's
            ' feature class.
            If pFCLayer Is Nothing Then
                errmessage = "Could not create the BatchPoint feature class in the target dataset."
                ToolBatchPointGenerationWk = 20003
                Return ToolBatchPointGenerationWk
            End If
            Dim pFCBatch As IFeatureClass = pFCLayer.FeatureClass
            Dim ifldName As Integer, iFldBatchDone As Integer, iFldSnapOn As Integer, iFldSrcType As Integer, ifldDesp As Integer
            Dim apFieldName As ApField = apLayer.Fields.GetApFieldByTagName("NAME")
            Dim apFieldBatchDone As ApField = apLayer.Fields.GetApFieldByTagName("BATCHDONE")
            Dim apFieldSnap As ApField = apLayer.Fields.GetApFieldByTagName("SNAPON")
            Dim apFieldDesp As ApField = apLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            Dim apFieldSrcType As ApField = apLayer.Fields.GetApFieldByTagName("SRCTYPE")
            ' Column indexes are found by each field's Name, and the NAME and DESCRIPTION lengths
            ' are read so longer input can be cut to fit.
            ifldName = pFCBatch.FindField(apFieldName.Name)
            Dim lColumnWidth As Double = pFCBatch.Fields.Field(ifldName).Length
            iFldBatchDone = pFCBatch.FindField(apFieldBatchDone.Name)
            iFldSnapOn = pFCBatch.FindField(apFieldSnap.Name)
            ifldDesp = pFCBatch.FindField(apFieldDesp.Name)
            Dim lColumnWidthDesp As Double = pFCBatch.Fields.Field(ifldDesp).Length
            iFldSrcType = pFCBatch.FindField(apFieldSrcType.Name)

            Dim pFeatureNew As IFeature
            fBatchPointGen = New FormBatchPointGeneration

            ' Dialog defaults: batch not done, snapping on, source type Outlet.
            fBatchPointGen.cboBatchDone.Text = "0"
            fBatchPointGen.cboSnapOn.Text = "1"
            fBatchPointGen.cboSrcType.Text = "Outlet"
            fBatchPointGen.ShowDialog()

            ' A cancelled dialog returns before the edit session starts, so no feature is created.
            If Not fBatchPointGen Is Nothing Then
                If fBatchPointGen.bCancel Then
                    Return 0
                End If
            End If
            ' The edit session opens before CreateFeature so the new feature is written inside it;
            ' the normal path closes it with False and the Catch with True.
            igpUtil2.SetupEditSession(pFCBatch)
            pFeatureNew = pFCBatch.CreateFeature()
            pFeatureNew.Shape = ppoint
            s = fBatchPointGen.txtName.Text
            If s <> "" Then
                ' Text longer than the column is cut to the column length: a 60-character name in
                ' a 50-character column keeps its first 50 characters.
                If Len(s) > lColumnWidth Then
                    s = Microsoft.VisualBasic.Left(s, lColumnWidth)
                End If
                pFeatureNew.Value(ifldName) = s
            End If
            s = fBatchPointGen.txtDescription.Text
            ' Empty text leaves the column unset rather than writing an empty string.
            If s <> "" Then
                If Len(s) > lColumnWidthDesp Then
                    s = Microsoft.VisualBasic.Left(s, lColumnWidthDesp)
                End If
                pFeatureNew.Value(ifldDesp) = s
            End If

            ' The combo text is assigned as is to the small integer field; an empty box leaves the
            ' field unset.
            If fBatchPointGen.cboBatchDone.Text <> "" Then
                pFeatureNew.Value(iFldBatchDone) = fBatchPointGen.cboBatchDone.Text
            End If

            If fBatchPointGen.cboSnapOn.Text <> "" Then
                pFeatureNew.Value(iFldSnapOn) = fBatchPointGen.cboSnapOn.Text
            End If

            If fBatchPointGen.cboSrcType.Text <> "" Then
                ' Matching ignores case and surrounding spaces: " inlet " becomes "INLET" and
                ' stores 1; any other text stores 0.
                If Trim(UCase(fBatchPointGen.cboSrcType.Text())) = "INLET" Then
                    pFeatureNew.Value(iFldSrcType) = 1
                Else
                    pFeatureNew.Value(iFldSrcType) = 0  ' "Outlet"
                End If

            End If
            ' Store writes the feature with its shape and attributes before the edit session is
            ' closed.
            pFeatureNew.Store()
            igpUtil2.CleanupEditSession(False)
            Return 0

        Catch ex As Exception
            errmessage = ex.Message
            ToolBatchPointGenerationWk = -1
            If Not igpUtil2 Is Nothing Then
                igpUtil2.CleanupEditSession(True)
            End If
        Finally
            ' Finally also runs after the early returns, so the form is disposed, the view
            ' refreshed and the graphic removed on every exit, including cancel and 20003.
            If Not igpUtil2 Is Nothing Then
                igpUtil2.CleanupEditSession(False)
            End If
            If Not fBatchPointGen Is Nothing Then
                fBatchPointGen.Dispose()
            End If
            ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()
            ' Removes the temporary marker drawn in OnMouseUp, found by its BatchPoint name.
            ApConfigWork.apProgMgr.pUtils.RemoveElementsByName(ApConfigWork.apProgMgr.pMap, "BatchPoint")
        End Try

    End Function

    ''' <summary>
    ''' Occurs when this tool is de-activated
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean

        Me.Finalize()

        Return MyBase.Deactivate()
    End Function

#End Region

End Class
