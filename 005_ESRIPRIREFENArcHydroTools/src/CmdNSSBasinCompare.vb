' Runs an ArcMap "Basin Comparison" command: it compares one selected watershed with the selected
' stream gages and writes the results to a table. OnClick loads the ArcHydroTools.xml
' configuration and calls FindLayersR to resolve the Watershed and STREAMGAGES layers, then hands
' them to BasinComp. BasinComp reads the BASINCOMPARISON field lists from the configuration and
' opens the Excel regression workbook's Parameters sheet. It then writes one row for the watershed
' and one row per selected gage into a table kept in the watershed's workspace. For each gage it
' calls GetRQValues, which scales the gage's regional flows by the ratio of watershed to gage
' basin characteristics. It finishes by showing the table in a table window.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports Microsoft.Office.Interop
Imports System.Xml
<ComClass(CmdNSSBasinCompare.ClassId, CmdNSSBasinCompare.InterfaceId, CmdNSSBasinCompare.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdNSSBasinCompare")> _
Public Class CmdNSSBasinCompare
    Inherits BaseCommand
    ''' <summary>
    ''' m_pMxDoc and m_pMap are reassigned from the application's current document on every click,
    ''' so they always refer to the map in focus at that moment.
    ''' </summary>
    Public m_pMxDoc As IMxDocument
    Public m_pMap As IMap
    Public m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Public m_pProgmgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr
    Private m_sHelpTopic As String
    Private m_cApFields As ApFields

#Region "COM GUIDs"
    Public Const ClassId As String = "28375ad1-d595-47c2-af79-0d67f5985f60"
    Public Const InterfaceId As String = "e8558b62-9926-4b4d-bd40-2ea75a16bde8"
    Public Const EventsId As String = "e4ce0d1c-1fe5-4be3-a2bc-069a4deef153"
#End Region

    ''' <summary>
    ''' Set in OnCreate and used later for the document, the status bar progress animation and the
    ''' owner of the new table window.
    ''' </summary>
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
        ' The doubled braces in the format string are escapes, so the key ends in the GUID wrapped
        ' in single braces, e.g. CLSID\{28375ad1-...}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub
#End Region

    Public Sub New()
        Try

            m_category = "Arc Hydro Tools" 'localizable text
            m_caption = "Basin Comparison"
            m_message = m_caption  'localizable text
            m_toolTip = "NSS Basin Comparison"
            m_name = MyBase.GetType.Name

        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' The command stays enabled only when the hook is an ArcMap application; any other host
        ' leaves m_enabled False.
        If Not hook Is Nothing Then

            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True

            Else
                m_enabled = False
            End If
            If m_enabled Then

            End If
        End If

    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim strMsg As String
        Dim cApLayers As ApLayers
        Try
            m_pMxDoc = CType(m_application.Document, IMxDocument)
            m_pMap = m_pMxDoc.FocusMap

            ' Stops quietly if the ApFramework is not available. Otherwise it loads
            ' ArcHydroTools.xml only when it is not already loaded, so repeated clicks reuse the
            ' same configuration.
            If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then
                If (Not ApConfig.XMLLoaded("ArcHydroTools.xml")) Then
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If
            Else
                Exit Sub
            End If
            ' Bit 2 of the program debug level turns on this log entry; other bits do not affect
            ' it.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            End If
            ' FindLayersR returns 0 when both layers are resolved, and then the comparison runs. A
            ' return of 1 exits without a message. Any other code, including the 2 set by its
            ' Catch, shows the message text it filled in.
            Select Case FindLayersR(cApLayers, strMsg)
                Case 0
                    Dim bOK As Boolean = BasinComp(cApLayers)
                    Exit Sub
                Case 1
                    Exit Sub
                Case Else
                    ApConfigG.ShowMessage(strMsg, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                    Exit Sub
            End Select

        Catch ex As System.Exception
            MsgBox(ex.Message, , m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Describes the two layers the command needs and asks ApConfig.FindApLayers to match them
    ''' against the map and the configuration. The return code and sMsg come back through the ByRef
    ''' parameters for OnClick to act on.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim iFindLaysRet As Integer = 0
        Dim cApLayer As ApLayer
        Dim cApFields As ApFields
        Dim cApField As ApField
        Dim iUseCustForm As Integer = 0
        Try
            Dim cProgWrkMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            cApLayers = New ApLayers
            cApLayer = cApLayers.Create("Watershed", True, ApLayer.ApLayerType.eFeatureLayer, ApLayer.ApLayerCreation.eFindThenCreate, cApFields, esriGeometryType.esriGeometryPolygon)
            cApLayers.Add(cApLayer, cApLayer.TagName)
            ' This REGION field list is built after the Watershed layer is created, so only the
            ' STREAMGAGES layer receives it, as a field that must exist.
            cApFields = New ApFields
            cApField = cApFields.Create("REGION", ApField.ApFieldMustExist.eMustExist)
            cApFields.Add(cApField, cApField.TagName)

            cApLayer = cApLayers.Create("STREAMGAGES", True, ApLayer.ApLayerType.eFeatureLayer, ApLayer.ApLayerCreation.eFindThenCreate, cApFields, esriGeometryType.esriGeometryPoint)
            cApLayers.Add(cApLayer, cApLayer.TagName)
            ' The numeric arguments configure the layer-finding dialog and its behaviour inside
            ' the framework. The help file path is built from the executable folder.
            iFindLaysRet = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 0, iUseCustForm, 1, 5, 100, 60, 0.8, 1, Nothing, 1)
        Catch ex As System.Exception
            iFindLaysRet = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return iFindLaysRet
    End Function
    ''' <summary>
    ''' Does the whole comparison and returns True only when it reaches the end. Every validation
    ''' failure shows a message and leaves the function with the default False. The Finally block
    ''' always restores both layer selections, closes the workbook and resets the cursor, whatever
    ''' the outcome.
    ''' </summary>
    Private Function BasinComp(ByRef capLayers As ApLayers) As Boolean
        Dim pWshedFt As IFeature
        Dim strMsg As String = ""
        Dim iIdx As Integer
        Dim pWatershedLayer As IFeatureLayer
        Dim pWatershedFC As IFeatureClass
        Dim pWatershedCursor As IFeatureCursor
        Dim pGageStationsLayer As IFeatureLayer
        Dim pGageStationsFC As IFeatureClass
        Dim pGageStationsCursor As IFeatureCursor
        Dim pGageSFt As IFeature
        Dim pSelRows As ISelectionSet
        Dim pSelgages As ISelectionSet
        Dim cApFieldsTable As ApFields
        Dim cApFieldsSGS As ApFields
        Dim iGagesSelected As Integer
        Dim xlApp As Excel.Application
        Dim xlBook As Excel.Workbook
        Dim xlSheet As Excel.Worksheet
        Dim bFindSheet As Boolean = False
        Dim sExcelSheetnameParams As String 'Reg Eq. Parameters
        Dim sTblNoQ As String = "" 'table name
        Dim sTblDesc As String = "" 'name of the project
        Dim cXMLNode As XmlNode
        Dim newCursor As MouseCursor
        Dim pStandAloneTable As IStandaloneTable
        Dim sRegion As String
        Dim i As Integer
        Dim iGagesCnt As Integer = 0
        ' Suffixes that form the per-level field names RQ2, RQ5 … RQ100, QCA2 … and C_Q2 ….
        ' GetRQValues keeps its own copy, and the two must stay in step.
        Dim QV(5) As Integer
        Dim iDebug As Integer
        Dim pZonField As ApField
        Dim cApField As ApField
        Dim cApFieldX As ApField
        Dim cApFieldTmpX As ApField
        Dim cApFieldsX As ApFields, cApFieldsX_SGS As ApFields, cApFieldsAD As ApFields
        Dim pTable As ITable
        Dim pRowBuffer As IRow
        Dim sFormat As String
        Dim pWorkspace As IWorkspace
        Dim pDataset As IDataset
        Dim cApLayer As ApLayer
        Dim sTblName As String
        Dim pStandAloneTableCollection As IStandaloneTableCollection
        Dim pStandaloneTableItem As IStandaloneTable
        Dim pTableWind As ITableWindow2

        Try
            QV(0) = 2 'base value
            QV(1) = 5 'base value
            QV(2) = 10 'base value
            QV(3) = 25 'base value
            QV(4) = 50 'base value
            QV(5) = 100 'base value

            ' A wait cursor is used only when the debug level is 0. Otherwise newCursor stays
            ' Nothing, which is why every later cursor call is guarded.
            If ApConfigWork.pApProgMgr.GetProgDebug("", "") = 0 Then
                newCursor = New MouseCursor
                newCursor.SetCursor(2)
            End If

            Dim cBasinCompNode As XmlNode, cNSSParamsNode As XmlNode
            cBasinCompNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "BASINCOMPARISON", "", "")
            ' cNSSParamsNode is never assigned, so in effect this exits only when the
            ' BASINCOMPARISON node itself was not found.
            If cNSSParamsNode Is Nothing And cBasinCompNode Is Nothing Then
                MsgBox("BasinComparison Node is not found in the configuration: " & ApConfig.ConfigNodeName("ArcHydroTools.xml") & " under NSSParams.", MsgBoxStyle.OkOnly, m_caption)
                Exit Function
            End If
            ' BASINFIELDS defines the output table's columns and the watershed values, and
            ' STREAMGAGES defines the per-gage values. Both must exist before any layer or Excel
            ' work starts.
            With ApConfigWork.pApProgMgr.XMLMgr
                ''Get BasinFields Node
                cXMLNode = .GetChildNodeByName(cBasinCompNode, "ApFields[@TagName='BASINFIELDS']", True)
                If cXMLNode Is Nothing Then
                    MsgBox("BasinFields Node is not found in the configuration: " & ApConfig.ConfigNodeName("ArcHydroTools.xml") & "[NSSParams] under BasinComparison.", MsgBoxStyle.OkOnly, m_caption)
                    Exit Function
                Else
                    cApFieldsTable = ApConfigWork.pApProgMgr.GetApFields(cXMLNode)
                    If ApConfigWork.pApProgMgr.GetProgDebug("", "") > 2 Then
                        ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(cApFieldsTable.ToString, "cApFielsTable.Count=" & cApFieldsTable.Count, Nothing, 1)
                    End If
                End If
                ''Get StreamGages ApFields Node
                cXMLNode = .GetChildNodeByName(cBasinCompNode, "ApFields[@TagName='STREAMGAGES']", True)
                If cXMLNode Is Nothing Then
                    MsgBox("StreamGages Node is not found in the configuration: " & ApConfig.ConfigNodeName("ArcHydroTools.xml") & "[NSSParams] under BasinComparison.", MsgBoxStyle.OkOnly, m_caption)
                    Exit Function
                Else
                    cApFieldsSGS = ApConfigWork.pApProgMgr.GetApFields(cXMLNode)
                    If ApConfigWork.pApProgMgr.GetProgDebug("", "") > 2 Then
                        ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(cApFieldsSGS.ToString, "cApFieldsSGS.count=" & cApFieldsSGS.Count, Nothing, 1)
                    End If
                End If

            End With

            ''get the ApLayer from the capLayers collection - HUC12 Watersheds - selected feature
            cApLayer = capLayers.GetApLayerByTagName("Watershed")
            pWatershedLayer = cApLayer.pLayer
            pWatershedFC = pWatershedLayer.FeatureClass
            pDataset = CType(pWatershedFC, IDataset)
            pWorkspace = pDataset.Workspace

            ''get the ApLayer from the capLayers collection - Gage Stations (HUC12 and Sub-Watersheds data) - several features
            cApLayer = capLayers.GetApLayerByTagName("STREAMGAGES")
            pGageStationsLayer = cApLayer.pLayer
            pGageStationsFC = pGageStationsLayer.FeatureClass
            ' REGION comes from the field list FindLayersR gave the STREAMGAGES layer. It supplies
            ' the actual field name used later to read each gage's region.
            pZonField = cApLayer.Fields.GetApFieldByTagName("REGION")
            If Not newCursor Is Nothing Then
                newCursor.SetCursor(2)
            End If
            ''check if one and only one feature from Watershed layer is selected
            pSelRows = CType(pWatershedLayer, IFeatureSelection).SelectionSet
            ' Exactly one watershed must be selected, because the result table describes a single
            ' basin. Zero or several selections abort.
            If pSelRows.Count <> 1 Then
                MsgBox("Please select one and only one feature in " & pWatershedLayer.Name & " layer.", , m_caption)
                Exit Function
            End If
            pSelgages = CType(pGageStationsLayer, IFeatureSelection).SelectionSet
            iGagesSelected = pSelgages.Count
            ' At least one gage must be selected, since each selected gage becomes one comparison
            ' row.
            If iGagesSelected = 0 Then
                MsgBox("No features are selected in " & pGageStationsLayer.Name & " layer." & vbCrLf & "Please use the Similar Gage Selection function to select stream gages.", , m_caption)
                Exit Function
            End If
            pSelRows.Search(Nothing, False, pWatershedCursor)
            pWshedFt = pWatershedCursor.NextFeature()
            ''get the table name from the config file - new basin comparison table name
            With ApConfigWork.pApProgMgr.XMLMgr
                ' The table name comes from TBLPREFIX, falling back to "BComp". The description
                ' comes from TBLDESC, falling back to "Basin comparison for basin:".
                cXMLNode = .GetChildNodeByName(cBasinCompNode, "TBLPREFIX", True)
                If Not cXMLNode Is Nothing Then
                    sTblNoQ = cXMLNode.InnerText
                    sTblName = sTblNoQ
                End If
                If Trim(sTblName) = "" Then
                    sTblName = "BComp"
                End If
                ''get the description of the table
                cXMLNode = .GetChildNodeByName(cBasinCompNode, "TBLDESC", True)
                If Not cXMLNode Is Nothing Then
                    sTblNoQ = cXMLNode.InnerXml
                    sTblDesc = sTblNoQ
                End If
                If Trim(sTblDesc) = "" Then
                    sTblDesc = "Basin comparison for basin:"
                End If
            End With
            Dim sSelWsHydroID As String
            ' The watershed HydroID completes the name. HydroID 1234 gives table BComp_1234 and
            ' description "Basin comparison for basin: 1234". A negative or non-numeric HydroID
            ' gives BComp_cmp and "… cmp" instead. With no feature, neither name gets a suffix.
            If Not pWshedFt Is Nothing Then
                sSelWsHydroID = ApConfigWork.pApProgMgr.pUtils.GetHydroID(pWshedFt, "HYDROID")
                ''if the HYDROID of the selected watershed is not numeric or is less than zero, the table gets "_cmp" suffix
                If Not IsNumeric(sSelWsHydroID) Then
                    sTblName = sTblName & "_cmp"
                    sTblDesc = sTblDesc & " cmp"
                ElseIf CDbl(sSelWsHydroID) >= 0 Then
                    sTblName = sTblName & "_" & sSelWsHydroID
                    sTblDesc = sTblDesc & " " & sSelWsHydroID
                Else
                    sTblName = sTblName & "_cmp"
                    sTblDesc = sTblDesc & " cmp"
                End If
            End If
            ' Starting Excel through COM is the test for its presence; any failure here is
            ' reported as Excel not being installed.
            Try
                xlApp = New Excel.ApplicationClass
            Catch ex As Exception
                MsgBox("Microsoft Excel is not installed", , m_caption)
                Exit Function
            End Try
            ''look for the excel file
            Dim xlsLoc As String = ApConfigAHT.GetXLSLocation(ApConfigWork.pApProgMgr, "NSSParams", "EXCELDOCLOCATION", "EXCELDOCNAME")

            ' Dir returns an empty string when the path does not name an existing normal file.
            If Trim(Dir(xlsLoc, FileAttribute.Normal)) = "" Then
                MsgBox("Excel Regression Calculator File: " & xlsLoc & " is not found.", , m_caption)
                Exit Function
            End If
            xlBook = xlApp.Workbooks.Open(xlsLoc)
            bFindSheet = False
            sExcelSheetnameParams = "Parameters"
            ' Sheet names are compared trimmed and case-insensitively. The sheet is then fetched
            ' by the literal name "Parameters".
            For i = 1 To xlBook.Sheets.Count
                xlSheet = xlBook.Sheets(i)
                If Trim(UCase(xlSheet.Name)) = Trim(UCase(sExcelSheetnameParams)) Then bFindSheet = True
            Next
            If Not bFindSheet Then
                MsgBox("Worksheet " & sExcelSheetnameParams & " is not found in spreadsheet " & xlsLoc, , m_caption)
                Exit Function
            End If
            xlSheet = xlBook.Sheets("Parameters")
            If xlSheet Is Nothing Then
                MsgBox("Parameters worksheet is not found in " & xlsLoc, , m_caption)
                Exit Function
            End If

            With ApConfigWork.pApProgMgr.XMLMgr
                ''Get NSSFIELDS ApFields Node
                cXMLNode = .GetChildNodeByName(cBasinCompNode, "ApFields[@TagName='NSSFIELDS']", True)
                If Not cXMLNode Is Nothing Then
                    cApFieldsX = ApConfigWork.pApProgMgr.GetApFields(cXMLNode)
                    cApFieldsX_SGS = New ApFields
                    cApFieldsAD = New ApFields
                    For Each cApField1 As ApField In cApFieldsX.Values
                        cApFieldTmpX = cApFieldsSGS.GetApFieldByTagName(cApField1.TagName)
                        If cApFieldTmpX Is Nothing Then
                            MsgBox("The field " & cApField1.TagName & " defined in the XML under the BASINCOMPARISON/NSSFIELDS node is missing under the BASINCOMPARISON/STREAMGAGES node.", , m_caption)
                            Exit Function
                        End If
                        cApFieldsX_SGS.Add(cApFieldTmpX, cApFieldTmpX.TagName)
                    Next
                    For Each cApField1 As ApField In cApFieldsX.Values
                        cApFieldTmpX = cApFieldsTable.GetApFieldByTagName(cApField1.TagName)
                        If cApFieldTmpX Is Nothing Then
                            MsgBox("The field " & cApField1.TagName & " defined in the XML under the BASINCOMPARISON/NSSFIELDS node is missing under the BASINCOMPARISON/BASINFIELDS node.", , m_caption)
                            Exit Function
                        End If
                        cApFieldsAD.Add(cApFieldTmpX, cApFieldTmpX.TagName)
                    Next
                    ''Get the column# for all fields involved in datacalc
                    GetParamsFieldIndex(xlSheet, cApFieldsX)
                Else

                    MsgBox("Parameters node is not defined in the configuration: " & ApConfig.ConfigNodeName("ArcHydroTools.xml") & " under NSSParams.", MsgBoxStyle.OkOnly, m_caption)
                    Exit Function
                End If
            End With
            ' An existing table with this name in the watershed workspace is reused. Otherwise a
            ' new one is created below with the BASINFIELDS schema.
            pTable = ApConfigWork.pApProgMgr.pUtils.GetpTable(m_pMap, sTblName, esriDatasetType.esriDTTable, pWorkspace.PathName)
            If pTable Is Nothing Then

                ''create the Basin comparison watershed layer table 
                cApLayer = capLayers.Create(sTblName, False, ApLayer.ApLayerType.eTable, ApLayer.ApLayerCreation.eCreateNew, cApFieldsTable, esriGeometryType.esriGeometryAny)
                'This will create table (because this is not an ft) with the above name in the same workspace as the BasinFt workspace
                cApLayer.Name = sTblName
                cApLayer.Desc = sTblDesc
                ' The table is created in the same workspace as the watershed feature class, with
                ' OID and SHAPE as the object ID and geometry names. A missing pTable afterwards
                ' means creation failed.
                ApConfigWork.pApProgMgr.pUtils.CreateFeatureLayerFromApLayer(cApLayer, pWorkspace, "OID", "SHAPE", Nothing, Nothing, Nothing, Nothing, "", 0, False)
                If Not cApLayer.pTable Is Nothing Then
                    CType(m_pMap, ITableCollection).AddTable(cApLayer.pTable)
                    pStandAloneTable = New StandaloneTable
                    pStandAloneTable.Name = sTblDesc 'table
                    pTable = cApLayer.pTable
                Else
                    MsgBox("Table " & sTblName & " could not be created in workspace " & pWorkspace.PathName & ".", , m_caption)
                    Exit Function
                End If
            End If
            If Not pTable Is Nothing Then
                ' Existing rows are removed, so the table only ever holds the current run's
                ' watershed and gages.
                If pTable.RowCount(Nothing) > 0 Then
                    ApConfigWork.pApProgMgr.pUtils.Try2RemoveRecords(pTable, Nothing)
                End If
            End If

            ' The field indexes are first mapped to the watershed feature class so GetValues reads
            ' the selected feature. They are then remapped to the output table so the values are
            ' written to the right columns. Swapping this order would mix up the columns.
            cApFieldsTable.UpdateFieldsIndex(pWatershedFC)

            ''populate the initial field values - RQ is 1
            cApFieldsTable.GetValues(pWshedFt)
            cApFieldsAD.GetValues(pWshedFt)

            cApFieldsTable.UpdateFieldsIndex(pTable)
            ' The watershed compared with itself has ratio 1, so every RQ is 1 and each QCA equals
            ' the matching C_Q with one decimal place. For example, C_Q10 = 1234.56 gives QCA10 =
            ' "1234.6".
            For iIdx = 0 To UBound(QV)
                sRegion = CStr(QV(iIdx))
                cApField = cApFieldsTable.GetApFieldByName("RQ" & sRegion)
                cApField.Value = 1
                cApField = cApFieldsTable.GetApFieldByName("QCA" & CStr(QV(iIdx)))
                cApFieldTmpX = cApFieldsTable.GetApFieldByName("C_Q" & sRegion)
                cApField.Value = Format(CDbl(cApFieldTmpX.Value), "0.0")
            Next
            ' The first stored row is always the watershed row; the gage rows follow it.
            pRowBuffer = pTable.CreateRow()

            ApConfigWork.pApProgMgr.SetMsg("Processing watershed record: OID=" & pWshedFt.OID & " HydroID=" & ApConfigWork.pApProgMgr.pUtils.GetHydroID(pWshedFt, "HYDROID"))

            ' Only fields found in the table (index ≥ 0) are written. Numeric values are formatted
            ' when the field's FORMAT parameter contains a decimal point. An empty FEATUREID is
            ' filled from the watershed HydroID, and only when that HydroID is zero or positive.
            For Each cApFieldX In cApFieldsTable.Values
                If cApFieldX.index >= 0 Then
                    If cApFieldX.Value <> "" Then
                        If IsNumeric(cApFieldX.Value) Then
                            sFormat = cApFieldX.GetAdditionalParams("", ";", "=", False).GetValueString("FORMAT", "")
                            If sFormat <> "" And InStr(sFormat, ".") > 0 Then
                                pRowBuffer.Value(cApFieldX.index) = Format(CDbl(cApFieldX.Value), sFormat)
                            Else
                                pRowBuffer.Value(cApFieldX.index) = cApFieldX.Value
                            End If
                        Else
                            pRowBuffer.Value(cApFieldX.index) = cApFieldX.Value
                        End If
                    Else
                        If UCase(cApFieldX.TagName) = "FEATUREID" Or UCase(cApFieldX.Name) = "FEATUREID" Then
                            cApFieldX.Value = ApConfigWork.pApProgMgr.pUtils.GetHydroID(pWshedFt, "HYDROID")
                            If CDbl(cApFieldX.Value) >= 0 Then
                                pRowBuffer.Value(cApFieldX.index) = cApFieldX.Value
                            End If
                        End If
                    End If
                End If
            Next
            pRowBuffer.Store()
            Dim pAniStep As IAnimationProgressor
            pAniStep = m_application.StatusBar.ProgressAnimation
            pAniStep.Animation = esriAnimations.esriAnimationOther
            pAniStep.Show()
            '   note: .Play(lowest integer, Highest integer, Incriment) (%)
            pAniStep.Play(0, 100, 1)

            ' Loops over the selected gages in cursor order, storing one table row per gage.
            pSelgages.Search(Nothing, False, pGageStationsCursor)
            pGageSFt = pGageStationsCursor.NextFeature()

            iGagesCnt = 0
            Do While Not pGageSFt Is Nothing
                If Not newCursor Is Nothing Then
                    newCursor.SetCursor(2)
                End If
                iGagesCnt += 1
                pRowBuffer = pTable.CreateRow()
                ' Values are cleared before each gage, so a field missing from this gage cannot
                ' carry over the previous gage's value.
                For Each cApFieldX In cApFieldsSGS.Values
                    cApFieldX.Value = ""
                Next
                ''reinitialize fields for each record
                cApFieldsSGS.UpdateFieldsIndex(pGageStationsFC)

                cApFieldsSGS.GetValues(pGageSFt)

                ' The gage name is used only in the progress and log messages. If neither NAME nor
                ' STA_NAME exists, the previous name, or the watershed HydroID, is shown.
                cApFieldX = cApFieldsSGS.GetApFieldByTagName("NAME")
                If cApFieldX Is Nothing Then cApFieldX = cApFieldsSGS.GetApFieldByName("STA_NAME")
                If Not cApFieldX Is Nothing Then
                    sSelWsHydroID = cApFieldX.Value
                End If
                ApConfigWork.pApProgMgr.SetMsg("Processing " & CStr(iGagesCnt) & " of " & iGagesSelected & " Gage Stations. Name=" & sSelWsHydroID)
                For Each cApFieldX In cApFieldsX_SGS.Values
                    cApFieldX.Value = ""
                Next

                cApFieldsX_SGS.GetValues(pGageSFt)

                ' Uses the configured REGION field's actual name when one was resolved, and the
                ' literal REGION otherwise. A gage with an empty region keeps its RQ and QCA
                ' fields empty.
                If pZonField Is Nothing Then
                    sRegion = ApConfigWork.pApProgMgr.pUtils.GetValue(pGageSFt, "REGION")
                Else
                    sRegion = ApConfigWork.pApProgMgr.pUtils.GetValue(pGageSFt, pZonField.Name)
                End If
                If sRegion <> "" Then
                    If Not GetRQValues(cApFieldsX, cApFieldsSGS, cApFieldsX_SGS, cApFieldsAD, xlSheet, sRegion, "") Then
                        strMsg = strMsg & "RQ and QCA values were not computed for gage " & sSelWsHydroID & " in region " & sRegion & "." & vbCrLf
                    End If
                End If
                ' The indexes are remapped to the output table before writing. Empty values are
                ' skipped, so their columns stay unset.
                cApFieldsSGS.UpdateFieldsIndex(pTable)

                For Each cApFieldX In cApFieldsSGS.Values
                    If cApFieldX.index >= 0 Then
                        If cApFieldX.Value <> "" Then
                            'MSG field is limited to 100 characters
                            If UCase(cApFieldX.Name) = "MSG" Then
                                ' The MSG value is cut to its first 100 characters before being
                                ' stored.
                                pRowBuffer.Value(cApFieldX.index) = IIf(Len(cApFieldX.Value) > 100, Left(cApFieldX.Value, 100), cApFieldX.Value)
                            Else
                                pRowBuffer.Value(cApFieldX.index) = cApFieldX.Value
                            End If
                        End If
                    End If
                Next
                pRowBuffer.Store()

                pGageSFt = pGageStationsCursor.NextFeature()
            Loop

            ' Gages whose RQ/QCA computation raised an error are collected in strMsg and written
            ' to the log in one entry.
            If strMsg <> "" Then
                ApConfig.Write2Log(strMsg, True, -1, True, "", Nothing)
            End If

            ' Looks for a standalone table already in the map whose layer name or dataset name
            ' matches the table name, or whose dataset name matches the description,
            ' case-insensitively. Otherwise it wraps pTable in a new standalone table. Either way
            ' the displayed name becomes the description.
            sTblName = UCase(sTblName)
            pStandAloneTableCollection = m_pMap
            For iIdx = 0 To pStandAloneTableCollection.StandaloneTableCount - 1
                pStandaloneTableItem = pStandAloneTableCollection.StandaloneTable(iIdx)
                pDataset = pStandaloneTableItem
                If UCase(pStandaloneTableItem.Name) = sTblName Or sTblName = UCase(pDataset.Name) Or UCase(sTblDesc) = UCase(pDataset.Name) Then
                    pStandAloneTable = pStandaloneTableItem
                    Exit For
                End If
            Next
            If pStandAloneTable Is Nothing Then
                pStandAloneTable = New StandaloneTable
                pStandAloneTable.Table = pTable
            End If
            If Not pStandAloneTable Is Nothing Then
                'Add description to the table layer
                pStandAloneTable.Name = sTblDesc 'table
            End If

            ' Reuses an open table window for this table when there is one, and otherwise creates
            ' and shows a new window owned by the application.
            pTableWind = New TableWindow
            pTableWind = pTableWind.FindViaStandaloneTable(pStandAloneTable)
            If pTableWind Is Nothing Then
                pTableWind = New TableWindow
                pTableWind.StandaloneTable = pStandAloneTable
                pTableWind.ShowSelected = False
                pTableWind.Application = m_application
            End If

            If Not pTableWind.IsVisible() Then pTableWind.Show(True)
            BasinComp = True
        Catch ex As System.Exception
            BasinComp = False
            ' iDebug is never assigned here, so its default 0 makes the full exception text appear
            ' in a message box.
            If iDebug = 0 Then ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(ex.ToString, m_caption, Nothing, 0)
        Finally
            ' Restores the watershed and gage selections that were in place when the command
            ' started.
            If Not pWatershedLayer Is Nothing And Not pSelRows Is Nothing Then ApConfigWork.pApProgMgr.pUtils.ReApplySelection(pWatershedLayer, pSelRows, m_pMap, False)
            If Not pGageStationsLayer Is Nothing And Not pSelgages Is Nothing Then ApConfigWork.pApProgMgr.pUtils.ReApplySelection(pGageStationsLayer, pSelgages, m_pMap, True)
            cApLayer = Nothing
            capLayers = Nothing
            cApField = Nothing
            If Not xlApp Is Nothing Then
                If Not xlBook Is Nothing Then
                    ' The workbook is closed without saving, so reading the Parameters sheet never
                    ' changes the regression file.
                    xlBook.Close(False)
                    xlBook = Nothing
                    xlApp = Nothing
                End If
            End If
            pStandAloneTable = Nothing
            pTableWind = Nothing
            If Not newCursor Is Nothing Then
                newCursor.SetCursor(1)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Replaces each NSS field's Value with the contents of the worksheet named range given by its
    ''' AliasName. GetRQValues later uses that content as a column number. With On Error Resume
    ''' Next, a missing name leaves that field's Value unchanged.
    ''' </summary>
    Private Sub GetParamsFieldIndex(ByVal wkSheet As Excel.Worksheet, ByVal cApFields As ApFields)
        ''This function will store the field index
        On Error Resume Next
        Dim cApField As ApField
        For Each cApField In cApFields.Values
            cApField.Value = wkSheet.Range(cApField.AliasName).Value
        Next
    End Sub

    ''' <summary>
    ''' Computes RQ and QCA for one gage in one region. It reads the region's start row from the
    ''' sheet and multiplies the ratios of watershed to gage parameters, each raised to its sheet
    ''' exponent. It returns True unless an exception is raised. sMsg is passed by value, so the
    ''' text gathered here reaches only the log written in the Catch.
    ''' </summary>
    Private Function GetRQValues(ByVal cApFieldsParams As ApFields, ByVal cApFieldsSGS As ApFields, ByVal cApFieldsGages As ApFields, ByVal cApFieldsWsh As ApFields, ByVal xlSheet As Excel.Worksheet, ByVal strRegionID As String, Optional ByVal sMsg As String = "") As Boolean
        Dim iRow As Integer
        Dim iIdx As Integer, QV(5) As Integer
        Dim sRegionNum As String
        Dim sQFldName As String, sRQFldName As String
        Dim cApFld As ApField
        Dim cApFldWsh As ApField, cApFldGages As ApField
        Dim strDebug As String
        Dim newValue As Double
        Dim dVn As Double, dVn1 As Double, dVn2 As Double
        Dim cApFieldTmp As ApField
        Dim dRec As ESRI.PRIREFEN.ApFramework.dCollection
        Dim dColl As New ESRI.PRIREFEN.ApFramework.dCollection
        Dim sFormat As String
        Dim sX, sXL, sXName As String
        Dim iStart As Integer
        Dim cApFldQ As ApField, cApFldRQ As ApField
        Const MAXREGIONS As Integer = 5
        Try
            QV(0) = 2 'base value
            QV(1) = 5 'base value
            QV(2) = 10 'base value
            QV(3) = 25 'base value
            QV(4) = 50 'base value
            QV(5) = 100 'base value

            ' A numeric region such as 3 looks up the named range Region3. Any other region text
            ' is used directly as the range name. That cell must hold the first row of the
            ' region's block.
            If IsNumeric(strRegionID) Then
                sXName = "Region" & strRegionID
            Else
                sXName = strRegionID
            End If
            sXL = CStr(xlSheet.Range(sXName).Value)
            If Not IsNumeric(sXL) Then
                sMsg = sMsg & "RowStartIndex is not stored in " & sXName
            Else
                iStart = CInt(sXL)
                newValue = 1
                cApFieldsSGS.GetApFieldByName("MSG")
                For iIdx = 0 To MAXREGIONS
                    newValue = 1 'initial value
                    sRegionNum = CStr(QV(iIdx))
                    sRQFldName = "RQ" & sRegionNum
                    sQFldName = "QCA" & sRegionNum
                    ' The six levels occupy consecutive rows. If Region3 holds 40, levels 2 … 100
                    ' use rows 40 … 45.
                    iRow = iStart + iIdx
                    ''if the regions do not start on following rows, a iStart index for each one of them is necessary
                    For Each cApFld In cApFieldsParams.Values
                        ' The cell at this row and the parameter's column (set by
                        ' GetParamsFieldIndex) is the exponent. Blank, non-numeric or zero cells
                        ' are skipped and leave newValue unchanged.
                        sXL = CStr(xlSheet.Cells(iRow, CInt(cApFld.Value)).Value)
                        If IsNumeric(sXL) AndAlso sXL <> 0 Then
                            dVn = CDbl(sXL)
                            cApFldWsh = cApFieldsWsh.GetApFieldByTagName(cApFld.TagName)
                            cApFldGages = cApFieldsGages.GetApFieldByTagName(cApFld.TagName)
                            If Not cApFldWsh Is Nothing And Not cApFldGages Is Nothing Then
                                If IsNumeric(cApFldWsh.Value) And IsNumeric(cApFldGages.Value) Then
                                    dVn1 = CDbl(cApFldWsh.Value)
                                    dVn2 = CDbl(cApFldGages.Value)

                                    ' Both values must be positive before any EXPRESSION offset is
                                    ' added, and again after it, so the ratio and power stay
                                    ' defined. Example: watershed area 50, gage area 25, exponent
                                    ' 0.7 gives a factor of 2^0.7 ≈ 1.62. With EXPRESSION=1 it
                                    ' becomes (51/26)^0.7 instead.
                                    If dVn1 > 0 And dVn2 > 0 Then
                                        dColl = cApFld.GetAdditionalParams("", ";", "=", False)
                                        If Not dColl Is Nothing Then
                                            sX = dColl.GetValueString("EXPRESSION", "")
                                            If IsNumeric(sX) Then
                                                dVn1 = dVn1 + CDbl(sX)
                                                dVn2 = dVn2 + CDbl(sX)
                                            End If
                                        End If
                                        If dVn1 > 0 And dVn2 > 0 Then
                                            newValue = newValue * (dVn1 / dVn2) ^ dVn
                                        End If
                                    End If
                                End If
                            End If
                            strDebug = strDebug & cApFld.Name & "=" & sXL & ", "
                        Else
                            sMsg = sMsg & cApFld.Name & ":idx=" & sXL
                        End If
                    Next

                    ' RQ is the product over all parameters for this level and starts from 1. QCA
                    ' is C_Q times RQ, so with C_Q = 1000 and RQ ≈ 1.62 the QCA is about 1620.
                    cApFldRQ = cApFieldsSGS.GetApFieldByTagName(sRQFldName)
                    cApFldQ = cApFieldsSGS.GetApFieldByTagName(sQFldName)
                    If Not cApFldRQ Is Nothing Then
                        cApFldRQ.Value = newValue
                        ''Calculate relax Q values
                        cApFieldTmp = cApFieldsSGS.GetApFieldByTagName("C_Q" & sRegionNum)
                        If Not cApFldQ Is Nothing And Not cApFieldTmp Is Nothing Then
                            sXL = cApFieldTmp.Value
                            If IsNumeric(sXL) Then
                                dVn1 = CDbl(sXL) 'Const Regional QSGS Az
                                ' dRec is read only once, so the FORMAT of the first C_Q field
                                ' found is applied to the QCA values of every level.
                                If dRec Is Nothing Then
                                    dRec = cApFieldTmp.GetAdditionalParams("", ";", "=", False)
                                End If
                                If Not dRec Is Nothing Then
                                    sFormat = dRec.GetValueString("FORMAT", "")
                                End If
                                If sFormat <> "" Then
                                    cApFldQ.Value = Format(dVn1 * newValue, sFormat)
                                Else
                                    cApFldQ.Value = CStr(dVn1 * newValue)
                                End If
                            End If
                        End If
                    End If
                    strDebug = strDebug & vbCrLf
                Next
                ' At a debug level above 1, the exponents read for each level are shown, one line
                ' per level.
                If ApConfigWork.pApProgMgr.GetProgDebug("", "") > 1 Then MsgBox(strDebug, , )
            End If
            GetRQValues = True
        Catch ex As System.Exception
            GetRQValues = False
            ApConfig.Write2Log("GetRQValues " & sXName & ": " & ex.Message & " " & sMsg, False, -1, True, "", Nothing)
        End Try
    End Function
#End Region
End Class
