' Adds an ArcMap command that selects the stream gages whose attributes are close to those of one
' selected watershed. A click first resolves a watershed polygon layer and a stream gage point
' layer, with the fields each must have, through the framework's layer finder. Then the selected
' watershed's region id and parameter values are read, each parameter gets a percentage tolerance
' picked by region, and a dialog lets the user change those tolerances. The tolerances become a
' where clause that replaces the gage layer's selection. The parameter field collection is shared
' state: FindLayersR fills it, SelectGages reads it and replaces it with the dialog's copy, and
' SelectGages' Finally block clears it, so FindLayersR must run before each SelectGages call.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT

<System.Runtime.InteropServices.Guid("4e0d2682-b7f5-477e-9c0c-aa1d7bb49d76"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdNSSGageSelection")> _
Public Class CmdNSSGageSelection
    Inherits BaseCommand
#Region "Public Fields"
    'documents
    Public m_pMxDoc As IMxDocument
    Public m_pMap As IMap

    ''editor
    Public m_pEditor As IEditor

    Public m_pProgmgr As ApProgworkMgr
    Dim m_sHelpTopic As String
    ''' <summary>
    ''' Parameter fields read from the configuration; filled in FindLayersR, replaced by the
    ''' dialog's edited copy and set to Nothing at the end of SelectGages.
    ''' </summary>
    Private cApfields As ApFields
#End Region

    ''' <summary>
    ''' COM identity of the command; ClassId matches the Guid attribute on the class.
    ''' </summary>
    Public Const ClassId As String = "4e0d2682-b7f5-477e-9c0c-aa1d7bb49d76"
    Public Const InterfaceId As String = "61dcc3c3-0d5e-451e-b5f5-1cbd70d04827"
    Public Const EventsId As String = "678dc12e-d300-44f7-9f4d-6c22159c4d27"

    Private m_application As IApplication

    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, giving a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{4e0d2682-b7f5-477e-9c0c-aa1d7bb49d76} under which the command
        ' is registered in the ArcMap command category.
        Call MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Call MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Public Sub New()
        Try
            MyBase.m_category = "Arc Hydro Tools" 'localizable text
            MyBase.m_caption = "Similar Gage Selection"  'localizable text
            MyBase.m_message = Me.m_caption 'localizable text
            MyBase.m_toolTip = "NSS Similar Gage Selection" 'localizable
            ' The command name comes from the runtime type name, here "CmdNSSGageSelection".
            MyBase.m_name = MyBase.GetType.Name  'unique id, non-localizable (e.g. "My_command")
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)
        'NOTE : The instance of the application object is obtained through the 
        '       hook variable during creation of the command class.
        '       (example) m_application = CType(hook, IApplication)
        '       The hook variable is an object so you can pass to various 
        '       other objects.  In this case it is passed to the base class.
        '       It is recommended to use a try catch block for error handling.
        If hook Is Nothing Then Exit Sub
        ' The application is kept so OnClick can reach the document and focus map. The command is
        ' enabled only when the host is ArcMap (IMxApplication).
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            MyBase.m_enabled = True
        Else
            MyBase.m_enabled = False
        End If

        Exit Sub
    End Sub

    Public Overrides Sub OnClick()
        Dim sMsg As String
        Dim cApLayers As ApLayers

        Try
            ' The document and focus map are fetched again on each click, so they follow whichever
            ' map is active at that moment.
            m_pMxDoc = m_application.Document
            m_pMap = m_pMxDoc.FocusMap

            ' Stops quietly if the framework is not loaded; the ArcHydroTools configuration is
            ' loaded only on the first use that finds it missing.
            If ApConfig.ApFrameworkLoaded(m_application, False, MyBase.GetType.ToString) = False Then Exit Sub
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            ' Bitwise test: the log line is written only when Flag2 is set in the debug level.
            If (ApConfigBasic.ProgDebugLevel And cDebug.Flag2) = cDebug.Flag2 Then _
                    ApConfig.Write2Log(MyBase.GetType.ToString + " first time chking XMLFILE is loaded=" + CStr((ApConfig.XMLLoaded("ArcHydroTools.xml"))), False, -1L, True, "", Nothing)

            ' Result codes: 0 means both layers were resolved and the selection runs, 1 ends the
            ' click without any message, and any other value (including 2 from an exception) shows
            ' the returned message.
            Select Case FindLayersR(cApLayers, sMsg)
                Case 0
                    Dim bRes As Boolean = SelectGages(cApLayers)
                Case 1
                    'do nothing
                Case Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, , MyBase.m_caption)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the two required layer definitions and has the framework match them to layers in the
    ''' map. It returns the framework's result code, or 2 with a prefixed message on an exception.
    ''' It also fills cApfields, which SelectGages depends on.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, Optional ByRef sMsg As String = "") As Integer

        Dim iRes As Integer = 0
        'step 1 : find the layer : find the AllAPfields collection from the xml file and merge the apfields collections together

        Dim apFlds As ApFields = Nothing
        Dim apFld As ApField

        Dim cApLayer As ApLayer
        Dim xnApfields As Xml.XmlNode
        Dim apProgMgr As ApProgworkMgr

        Dim apFieldMustExist As Integer = ApField.ApFieldMustExist.mustexist_none
        Dim iUseCustForm As Integer = 0

        Try
            apProgMgr = ApConfigWork.apProgMgr
            ' Looks for the GAGEPARAMS field set under NSSParams first and falls back to NSSFIELDS
            ' when that node is absent.
            xnApfields = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "ApFields[@TagName='GAGEPARAMS']", "", "")
            If xnApfields Is Nothing Then xnApfields = apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "ApFields[@TagName='NSSFIELDS']", "", "")
            cApfields = apProgMgr.GetApFields(xnApfields) 'there is this no-save, readonly-once paradigm

            'Layer 0
            apFlds = New ApFields
            ' HYD_AREA on the watershed layer holds the region id that SelectGages reads and uses
            ' to pick ranges and to filter gages.
            apFld = apFlds.Create("HYD_AREA", ApField.ApFieldMustExist.mustexist_true)
            apFlds.Add(apFld, apFld.TagName)

            For Each apFld In cApfields.Values
                ' Watershed copies of each parameter field use the configured Name, while the gage
                ' copies below use AliasName, so one tag can map to differently named columns in
                ' the two layers.
                apFld = apFlds.Create(apFld.TagName, ApField.ApFieldMustExist.mustexist_true, , apFld.Name)
                apFlds.Add(apFld, apFld.TagName)
            Next

            cApLayers = New ApLayers

            ' The watershed must be a polygon layer and the gage layer a point layer; both layers,
            ' and every field in them, are marked as required.
            cApLayer = cApLayers.Create("Watershed", True, , , apFlds, esriGeometryType.esriGeometryPolygon)

            cApLayers.Add(cApLayer, cApLayer.TagName)


            apFlds = New ApFields
            ' REGION on the gage layer is compared with the watershed's region id when the user
            ' chooses same-region filtering.
            apFld = apFlds.Create("REGION", ApField.ApFieldMustExist.mustexist_true)
            apFlds.Add(apFld, apFld.TagName)

            For Each apFld In cApfields.Values
                apFld = apFlds.Create(apFld.TagName, ApField.ApFieldMustExist.mustexist_true, , apFld.AliasName)
                apFlds.Add(apFld, apFld.TagName)
            Next

            cApLayer = cApLayers.Create("STREAMGAGES", True, , , apFlds, esriGeometryType.esriGeometryPoint)

            cApLayers.Add(cApLayer, cApLayer.TagName)


            ''STEP 1:  Finds the ApLayers based on the collection of ApFields just defined above.  
            Dim sMxd As String = m_caption
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sHelpTopic As String = m_caption

            Dim nCols As Integer = 1
            Dim iVerify As Integer = 1
            Dim iGap As Integer = 0


            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim form As ApForm = Nothing 'Not used any more, always recreated
            If iUseCustForm = 0 Then form = Nothing 'feed the (null form), meaning creates one the first time it is needed

            ' Passes layout and help settings for the framework's layer picker. The layer list is
            ' passed by reference, and SelectGages reads the matched layers from it through each
            ' layer's pLayer.
            iRes = ApConfig.FindApLayers( _
                     cApLayers, _
                     ApConfig.ConfigNodeName("ArcHydroTools.xml"), _
                     sMsg, _
                     sMxd, _
                     sHelpFile, _
                    sHelpTopic, _
                    iVerify, _
                    iUseCustForm, _
                    nCols, _
                    iGap, _
                    iMinInputWidth, _
                    iMinLabelWidth, _
                    dChar2Width, _
                    iUseDescName, _
                    form, _
                    1 _
                        )
        Catch ex As Exception
            iRes = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return iRes

    End Function

    ''' <summary>
    ''' Reads the one selected watershed, sets per-region default tolerances, lets the user edit
    ''' them, and selects gages whose values lie within each tolerance of the watershed's values. It
    ''' returns False on a bad selection, an empty region or a cancel. On success or on an exception
    ''' it falls through and returns the default False.
    ''' </summary>
    Private Function SelectGages(ByRef cApLayers As ApLayers) As Boolean
        Dim pFeatureCursorWS As IFeatureCursor
        Dim dParams As dCollection
        Dim Frm As FormNSSSetFields
        Dim cApField As ApField
        Try


            Dim cApLayerWS As ApLayer = cApLayers.GetApLayerByTagName("Watershed")
            Dim pFLWS As IFeatureLayer = cApLayerWS.pLayer
            Dim pFeatureWS As IFeature

            Dim apFieldWSHydID As ApField
            Dim pQueryFilterWS As IQueryFilter

            apFieldWSHydID = cApLayerWS.Fields.GetApFieldByTagName("HYD_AREA")

            Dim sHydID As String

            Dim cApLayerGage As ApLayer
            Dim pFeatureClassGage As IFeatureClass
            Dim pFLGage As IFeatureLayer
            cApLayerGage = cApLayers.GetApLayerByTagName("STREAMGAGES")
            pFLGage = cApLayerGage.pLayer
            pFeatureClassGage = pFLGage.FeatureClass
            Dim apFieldGage As ApField
            apFieldGage = cApLayerGage.Fields.GetApFieldByTagName("REGION")


            Dim pSelectionSet As ISelectionSet
            Dim pFeatureSelectionWS As IFeatureSelection
            Dim pFeatureSelectionGage As IFeatureSelection
            pFeatureSelectionWS = pFLWS
            pSelectionSet = pFeatureSelectionWS.SelectionSet

            ' Exactly one selected watershed is required, because one feature supplies the region
            ' and all the reference values.
            If pSelectionSet.Count <> 1 Then
                MsgBox("Please select one and only one watershed.", , MyBase.m_caption)
                Return False
                Exit Function
            End If

            ' A Nothing filter returns a cursor over the whole selection, which here holds just
            ' one feature.
            pSelectionSet.Search(Nothing, False, pFeatureCursorWS)
            pFeatureWS = pFeatureCursorWS.NextFeature

            'step 1, get the region from the watershed, filter on nss fields.
            Dim sRegion As String
            ' The HYD_AREA value read here serves as the region key; an empty value stops the
            ' command.
            sRegion = ApConfigWork.pApProgMgr.pUtils.GetValue(pFeatureWS, apFieldWSHydID.Name)
            If sRegion = "" Then
                MsgBox("The field " & apFieldWSHydID.Name & " in the " & pFLWS.Name & " layer contains an invalid region id.", , MyBase.m_caption)
                Return False
                Exit Function
            End If
            ' Loads the selected watershed's attribute values into the parameter fields; these
            ' values are the centers of the ranges built below.
            cApfields.GetValues(pFeatureWS)
            For Each cApField In cApfields.Values
                dParams = cApField.GetAdditionalParams("", ";", "=", False)
                ' Sets each field's DefaultRange from its RANGES list using the region id as a
                ' 1-based index.
                SetDefaultRange(dParams, sRegion)
            Next

            Frm = New FormNSSSetFields
            Frm.init(cApfields)
            Frm.ShowDialog()

            If Frm.bCancelled = True Then
                Frm.Close()
                Return False
                Exit Function
            End If

            ' The dialog's field collection replaces cApfields, so the tolerances the user edited
            ' are the ones used to build the where clause.
            cApfields = Frm.cApFields
            Frm.Close()

            ' Lets pending window messages be processed after the dialog closes, before the query
            ' runs.
            Application.DoEvents()

            ' With a debug level above 2, lists each field's DefaultRange for inspection.
            If ApConfigWork.pApProgMgr.GetProgDebug("", "") > 2 Then
                Dim sRang As String = ""
                For Each cApField In cApfields.Values
                    dParams = cApField.GetAdditionalParams("", ";", "=", False)
                    sRang = sRang & cApField.Name & "=" & dParams.GetValueString("DefaultRange", "") & vbCrLf
                Next
                MsgBox(sRang)
            End If

            If Frm.bCancelled = True Then
                Return False
                Exit Function
            End If

            Dim sSql As String = ""
            Dim sWhere As String = ""
            Dim sCmp As String
            Dim sMin As String
            Dim sMax As String
            Dim iAllowZero As Integer

            If Frm.chkSameRegion.Checked Then
                ' The region value is inserted exactly as read, without quotes.
                sSql = "(" & apFieldGage.Name & "=" & sRegion & ")" 'check for those gages in the same region as the shape.
            End If
            Dim dVal As Double

            For Each cApField In cApfields.Values
                dParams = cApField.GetAdditionalParams("", ";", "=", False)
                ' DefaultRange is a percentage tolerance; when it or the field value is not
                ' numeric, that field adds no condition.
                sCmp = GetDefaultRange(dParams)


                ' Zero values are excluded only when ALLOWZERO is exactly "0".
                If CStr(dParams.GetValueString("ALLOWZERO", "")) = "0" Then
                    iAllowZero = 0
                Else
                    iAllowZero = 1
                End If

                If IsNumeric(sCmp) And IsNumeric(cApField.Value) Then
                    dVal = CDbl(cApField.Value)


                    'where clause is made with term on table from form
                    sMin = Math.Max(dVal * (1 + CDbl(sCmp) / 100), dVal * (1 - CDbl(sCmp) / 100))
                    sMax = Math.Min(dVal * (1 + CDbl(sCmp) / 100), dVal * (1 - CDbl(sCmp) / 100))

                    If sSql = "" Then
                        ' Numbers are formatted with the invariant culture and five decimals so
                        ' the clause always uses a dot as the decimal separator, whatever the
                        ' regional settings.
                        sSql = "(" & cApField.AliasName & ">=" & CDbl(sMax).ToString("0.00000", System.Globalization.CultureInfo.InvariantCulture) & _
                            " AND " & cApField.AliasName & "<=" & CDbl(sMin).ToString("0.00000", System.Globalization.CultureInfo.InvariantCulture) & _
                            ")" & IIf(iAllowZero = 0, " AND (" & cApField.AliasName & "<>0)", "") & " AND ( Not (" & cApField.AliasName & " is null))"
                    Else
                        sSql = sSql & " AND " & "(" & cApField.AliasName & ">=" & CDbl(sMax).ToString("0.00000", System.Globalization.CultureInfo.InvariantCulture) & _
                            " AND " & cApField.AliasName & "<=" & CDbl(sMin).ToString("0.00000", System.Globalization.CultureInfo.InvariantCulture) & _
                            ")" & IIf(iAllowZero = 0, " AND (" & cApField.AliasName & "<>0)", "") & " AND ( Not (" & cApField.AliasName & " is null))"
                    End If
                End If

            Next
            Dim iRes As Integer
            ' Without any condition no selection is made and no message is shown; the map is still
            ' refreshed.
            If sSql <> "" Then
                pQueryFilterWS = New QueryFilter
                pQueryFilterWS.WhereClause = sSql
                pFeatureSelectionGage = pFLGage
                ' esriSelectionResultNew replaces any existing gage selection rather than adding
                ' to it.
                pFeatureSelectionGage.SelectFeatures(pQueryFilterWS, esriSelectionResultEnum.esriSelectionResultNew, False)
                pSelectionSet = pFeatureSelectionGage.SelectionSet

                iRes = MsgBox(MyBase.m_caption & " operation successfully completed." & vbCrLf & vbCrLf & pSelectionSet.Count & " stream gage(s) selected. Would you like to see the selection statement?", MsgBoxStyle.YesNo, MyBase.m_caption)

                If iRes = MsgBoxResult.Yes Then
                    ' Counts of 0 and 1 both use the singular wording.
                    If pSelectionSet.Count = 0 Then
                        sCmp = " stream gage selected using the following where clause:"
                    ElseIf pSelectionSet.Count = 1 Then
                        sCmp = " stream gage selected using the following where clause:"
                    Else
                        sCmp = " stream gages selected using the following where clause:"
                    End If
                    ApConfigWork.pApUtilsGen.ShowMsgBox(sSql, pSelectionSet.Count & sCmp, Nothing, 1)
                End If

            End If
            ' Redraws the map so the new gage selection is visible.
            CType(m_pMap, IActiveView).Refresh()

        Catch ex As Exception
            MsgBox(ex.Message, , MyBase.m_caption)
        Finally
            If Not pFeatureCursorWS Is Nothing Then
                ' The watershed cursor is a COM object and is released explicitly.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorWS)
                pFeatureCursorWS = Nothing
            End If
            If Not Frm Is Nothing Then
                Frm.Dispose()
                Frm = Nothing
            End If
            dParams = Nothing
            cApLayers = Nothing
            ' Clearing the shared field collection means the next click must rebuild it in
            ' FindLayersR, which OnClick does before calling SelectGages.
            cApfields = Nothing
            cApField = Nothing
        End Try
    End Function

    ''' <summary>
    ''' With no key, returns the DefaultRange parameter. With a key, returns that 1-based entry of
    ''' the comma-separated RANGES list. It returns an empty string on an exception, such as a
    ''' non-numeric key.
    ''' </summary>
    Private Function GetDefaultRange(ByVal dParams As dCollection, Optional ByVal sKey As String = "") As String
        Dim sVal As String
        Dim sRanges() As String
        Dim sRanges1 As String
        Dim sCmp As String
        Try
            If sKey = "" Then
                sCmp = dParams.GetValueString("DefaultRange", "")
            Else
                sRanges1 = dParams.GetValueString("RANGES", "")
                If sRanges1 <> "" Then
                    If ApConfigBasic.StringParser(sRanges1, ",", sRanges) >= sKey Then
                        sCmp = sRanges(CInt(sKey) - 1)
                    End If
                End If
            End If
            sVal = sCmp
            Return sVal
        Catch ex As Exception
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Splits RANGES on commas and, when the parser's result is at least the key, stores the entry
    ''' at the 1-based key as DefaultRange. With RANGES "20,30,50" and region "2", DefaultRange
    ''' becomes "30". A key above the parser's result leaves the parameters unchanged.
    ''' </summary>
    Private Sub SetDefaultRange(ByVal dParams As dCollection, ByVal sKey As String)
        Dim sCmp As String
        Dim sRanges() As String
        Dim sRanges1 As String

        Try
            sRanges1 = dParams.GetValueString("RANGES", "")
            If sRanges1 <> "" Then
                If ApConfigBasic.StringParser(sRanges1, ",", sRanges) >= sKey Then
                    sCmp = sRanges(CInt(sKey) - 1)
                    dParams.RemoveByKey(sCmp)
                    dParams.SetValue(sCmp, "DefaultRange")
                End If
            End If
        Catch ex As Exception
            ' Any failure, such as a non-numeric or zero region key, falls back to a 50 percent
            ' default range.
            dParams.SetValue("50", "DefaultRange")
        End Try

    End Sub

End Class
