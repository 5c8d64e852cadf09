' ArcMap command that transfers time series values from source features to target features through
' an intersect layer of key and percentage pairs. A click resolves the needed layers and tables
' through the ApFramework extension and lets the user pick a type ID on a modal form. It then
' walks every target feature, gathers the intersect rows whose KEYTO matches that feature's
' HYDROID, and loads each matching source series. For each unique time step it writes one
' weighted-average row into the target table inside an edit session. The form reports its choice
' through the TypeIDSet event into a field that is read after the dialog closes. Early exits jump
' to the end of the Try block, so the Finally block still flushes the insert cursor, stops editing
' and releases cursors.
Option Strict Off
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Math
Imports System.Windows.Forms

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

Namespace ESRI.PRIREFEN.TimeSeriesMgr
''' <summary>
''' COM-visible so ArcMap can create the command by ProgId. The three GUID constants feed the
''' ComClass attribute and become the CLSID registry key used by registration, so changing them
''' changes the key ArcMap looks for.
''' </summary>
<ComClass(CmdTSValueTrans.ClassId, CmdTSValueTrans.InterfaceId, CmdTSValueTrans.EventsId), ProgId("ESRI.PRIREFEN.TimeSeriesMgr.CmdTSValueTrans")> Public Class CmdTSValueTrans
   Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    'class id for component
   Public Const ClassId As String = "f0601f8c-801a-4264-adc6-b0fe9bf3e4bc"
    'interface id for component
   Public Const InterfaceId As String = "74e67c2a-4ebb-4825-95dc-91da3336df01"
    'event interface id for component
   Public Const EventsId As String = "889f690b-f338-4902-8e15-257f24f27ffd"

   ''' <summary>
   ''' Set in OnCreate from the hook. OnClick and DoValueTransfer use it for the status bar and to
   ''' find the ApFramework extension.
   ''' </summary>
   Private m_application As ESRI.ArcGIS.Framework.IApplication
   Private m_pMxDoc As IMxDocument
   ''' <summary>
   ''' Cached on each click and read by ShowMsg; while it is Nothing, ShowMsg does nothing.
   ''' </summary>
   Private pStatusBar As IStatusBar

   ''' <summary>
   ''' Function key under which DoValueTransfer reads the help topic from the ArcHydroTools.xml
   ''' configuration; an empty value falls back to the command caption.
   ''' </summary>
   Private Const K_FUNCTIONNAME As String = "TSValueTrans"
   ''' <summary>
   ''' Configuration section read for the source and link field names; each empty entry falls back
   ''' to a fixed default name.
   ''' </summary>
   Private Const K_TSDisplay As String = "TimeSeriesDisplay"

   'Flag for user set typeID
   Private bTypeIDSet As Boolean
   ''' <summary>
   ''' Declared WithEvents so TypeIDForm_TypeIDSet receives the form's TypeIDSet event while the
   ''' dialog is shown.
   ''' </summary>
   Private WithEvents TypeIDForm As frmTypeID

   ''' <summary>
   ''' Created in each run of DoValueTransfer after the layers are validated; it supplies parameter
   ''' keys, Init and the list of unique time steps.
   ''' </summary>
   Private pTSProcessor As TSProcessor
   ''' <summary>
   ''' Set on each run to 0 when the application path contains \bin, else 1; the wait cursor is only
   ''' shown when it is 0.
   ''' </summary>
   Private iRunDebug As Integer

#Region "COM Registration Function(s)"
   ''' <summary>
   ''' Runs during COM registration of the assembly and adds the class to the ArcMap command
   ''' category so ArcMap can list it.
   ''' </summary>
   <ComRegisterFunction(), ComVisible(False)> _
   Public Shared Sub RegisterFunction(ByVal registerType As Type)
      ' Required for ArcGIS Component Category Registrar support
      ArcGISCategoryRegistration(registerType)

   End Sub

   ''' <summary>
   ''' Reverses RegisterFunction when the assembly is unregistered, removing the class from the same
   ''' category key.
   ''' </summary>
   <ComUnregisterFunction(), ComVisible(False)> _
   Public Shared Sub UnregisterFunction(ByVal registerType As Type)
      ' Required for ArcGIS Component Category Registrar support
      ArcGISCategoryUnregistration(registerType)

   End Sub

   Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
      ' The doubled braces are format escapes, giving a key like HKEY_CLASSES_ROOT\CLSID\{guid}
      ' with the braces that CLSID registry keys carry.
      Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      MxCommands.Register(sKey)

   End Sub

   Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
      Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      MxCommands.Unregister(sKey)

   End Sub

#End Region

   ''' <summary>
   ''' Sets the texts the BaseCommand base class exposes to ArcMap. m_name comes from the type name,
   ''' so renaming the class changes the command's identifier.
   ''' </summary>
   Public Sub New()
      Try

         MyBase.m_category = "TimeSeries Management Tools" 'localizable text 
         MyBase.m_caption = "Transfer Value"  'localizable text 
         MyBase.m_message = "Transfer TS Value"  'localizable text 
         MyBase.m_toolTip = "Transfer Value"  'localizable text 
         MyBase.m_name = Me.GetType.Name  'unique id, non-localizable (e.g. "MyCategory_MyCommand")

      Catch ex As System.Exception
         ' A failure here is only traced, so the command is still created with whatever texts were
         ' set before the error.
         System.Diagnostics.Trace.WriteLine(ex.Message)
      End Try

   End Sub

   '<summary>
   'A callback when the command is created. Cache reference to hook.
   '</summary>
   '<param name="hook"></param>
   Public Overrides Sub OnCreate(ByVal hook As Object)
      ' With a null hook nothing is cached and m_enabled is left untouched.
      If Not hook Is Nothing Then
         m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)
         m_pMxDoc = m_application.Document

         'Disable if it is not ArcMap
         If TypeOf hook Is IMxApplication Then
            MyBase.m_enabled = True
         Else
            MyBase.m_enabled = False
         End If
         ' XMLLoaded keeps init from running again once the configuration file is loaded.
         If MyBase.m_enabled Then
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
               ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If

         End If
      End If
   End Sub


   Public Overrides Sub OnClick()

      ' Repeats the load check from OnCreate, because OnCreate skips it when the hook is null or
      ' not an ArcMap application.
      If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
         ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
      End If

      ' Only the bit with value 2 of ProgDebugLevel matters here: level 3 or 6 writes this log
      ' entry, level 1 or 4 does not.
      If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
         ApConfig.Write2Log(Me.[GetType]().ToString() & " first time chking XMLFILE is loaded=" & _
         ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
      End If

      ' Refreshed on every click so ShowMsg writes to the current status bar during the transfer.
      pStatusBar = m_application.StatusBar

      DoValueTransfer()

   End Sub

    ''' <summary>
    ''' Builds a layer specification for ProjectPoint, Centroid, River, TerrainLayer, Subbasin,
    ''' HMSLink and HMSNode and passes it to ApConfig.FindApLayers with the ArcHydroTools.xml
    ''' configuration node name. It returns that call's code, or 2 with a message prefixed by
    ''' FindLayers,-192 when an exception occurs.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim lStartTicks As Long = System.DateTime.Now.Ticks()
        Dim retFindLayers As Integer = 0
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim iUseCustForm As Integer = 0

        Try
            Dim pApProgMgr As ApProgworkMgr
            pApProgMgr = ApConfigWork.apProgMgr

            ' A caller may pass Nothing. The ByRef parameter then receives a new collection, so
            ' the caller still sees the filled specification.
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers()
            End If

            'ProjectPoint
            pApLayer = cApLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.FeatureLayer, Nothing, Nothing, esriGeometryType.esriGeometryPoint)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            'end points
            pApLayer = cApLayers.Create("Centroid", True, ApLayer.ApLayerType.FeatureLayer, Nothing, Nothing, esriGeometryType.esriGeometryPoint)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' River
            pApLayer = cApLayers.Create("River", True, ApLayer.ApLayerType.FeatureLayer, Nothing, Nothing, esriGeometryType.esriGeometryPolyline)
            ' ISHEAD and ISDONE are added to the River layer as must-exist small-integer fields.
            With pApLayer.Fields
                pApField = .Create("ISHEAD", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pApField, pApField.TagName)

                pApField = .Create("ISDONE", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' TerrainLayer = DEM
            pApLayer = cApLayers.Create("TerrainLayer", True, ApLayer.ApLayerType.RasterLayer)
            pApLayer.AllowNull = False
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' iUseCustForm is fixed at 0 in this method, so Subbasin is always requested and no
            ' custom form is built below.
            If iUseCustForm = 0 Then
                'SubBasin
                pApLayer = cApLayers.Create("Subbasin", True, ApLayer.ApLayerType.FeatureLayer, Nothing, Nothing, esriGeometryType.esriGeometryPolygon)
                cApLayers.Add(pApLayer, pApLayer.TagName)
            End If

            ' Unlike the layers above, HMSLink and HMSNode get False as the second argument,
            ' E_CanCreateAndClear, and a trailing name equal to their tag.
            pApLayer = cApLayers.Create("HMSLink", False, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanCreateAndClear, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, True, "HMSLink")
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("HMSNode", False, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanCreateAndClear, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, True, "HMSNode")
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim sModuleDescription As String = "Testing Input Layers."
            Dim sTopicPart As String = ApConfig.getExePath + ApConfigTSMgr.helpFileName
            Dim sTitle As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pApForm As ApForm = Nothing

            If iUseCustForm = 0 Then
                pApForm = Nothing
            Else
                pApForm = New ApUserForm()
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' The layout arguments ask for one column, a gap of 5 and minimum input and label
            ' widths of 100 and 60. pApForm stays Nothing because iUseCustForm is 0.
            retFindLayers = ApConfig.FindApLayers( _
                                    cApLayers, ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), sMsg, sModuleDescription, _
                                    sTopicPart, sTitle, iVerify, iUseCustForm, nCols, _
                                    iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, _
                                    pApForm, 1)
        Catch ex As System.Exception
            retFindLayers = 2
            sMsg = "FindLayers,-192 " + ex.Message
        End Try
        Return retFindLayers
    End Function

   ''' <summary>
   ''' Runs the whole transfer. bContinue marks any early stop or error, and the success message
   ''' with elapsed time appears only when it is still False after the Finally block.
   ''' </summary>
   Private Sub DoValueTransfer()
      Dim pIFeatCur As IFeatureCursor
      Dim pFeat_FromRS As IFeature
      Dim iFRSID As Long
      Dim iHYDROID As Long
      Dim iFromSP As Long
      Dim iToSP As Long
      Dim iFromPct As Long
      Dim iToPct As Long
      Dim pUID As UID
      Dim pApProgworkMgr As ApProgworkMgr
      Dim bContinue As Boolean
      Dim sXMLPath As String
      Dim pMouseCursor As IMouseCursor 'MousePointer
      Dim pApLayerTSTable As ApLayer
      Dim pTableSourceTS As ITable
      Dim pTableDest As ITable
      Dim pIFeatCurDest As ICursor
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer
        Dim pApFields As ApFields
        Dim pApField As ApField
        Dim pFClass_targ As IFeatureClass
        Dim retVal As Integer
        Dim RowTotal As Long
        Dim iTSCnt As Integer = 0

        Dim sSourceWS As String
        Dim sDestWS As String

        Dim sFromField As String
        Dim sToField As String
        Dim sSourceTSVarIdFld As String
        Dim sSourceTSTimeFld As String
        Dim sSourceTSValueFld As String

      Dim sTSTypeId As String

        Dim pWorkspaceEdit As IWorkspaceEdit = Nothing

    Dim pIFeatCurS As IFeatureCursor
    Dim pQueryFilter As IQueryFilter2
    Dim pFeat_FromHydro As IFeature
    Dim pTS As TSHolders
    Dim pHolder As TSHolder
    Dim pUniqueTSTypeIds As dCollection
    Dim uniqueTimeSteps As String()
    Dim cObjUniqueTimeSteps As Object
    Dim lUniqueTSCnt As Long
    Dim lTimeStep As Long
    Dim sCurrTimeStep As String
    Dim dTypeFIDValue As Double
    Dim dtsValue As Double
    Dim tsval As TSValue
    Dim iFromVarId As Long
    Dim iFromTsTime As Long
    Dim iTypeIDFld As Long

        Dim pRowBuff As IRowBuffer
        Dim iDestTsValueFld As Integer
        Dim iDestTsTimeFld As Integer
        Dim iDestFeatureIdFld As Integer
        Dim iDestTypeIdFld As Integer
        Dim sApResults As dCollection
        Dim sMapName As String

      Dim iRowCnt As Long
    Dim lStartTicks As Long = System.DateTime.Now.Ticks()

      Try

         bContinue = False

         ' The ApFramework extension is located by a ProgID string in a UID. Without it nothing
         ' else can be resolved, and Exit Sub still passes through Finally.
         pUID = New UID
         pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
         pApProgworkMgr = m_application.FindExtensionByCLSID(pUID)

         If pApProgworkMgr Is Nothing Then
            MsgBox("ApFramework is not loaded.", MsgBoxStyle.OkOnly, m_caption)
            bContinue = True
            Exit Sub
         End If

         ' InStr with a binary compare is case-sensitive, so a path that contains \BIN but not
         ' \bin sets iRunDebug to 1.
         If InStr(ApConfig.AppPath(), "\bin", CompareMethod.Binary) > 0 Then
            iRunDebug = 0
         Else
            iRunDebug = 1
         End If

         ' Tag names are the keys later used with GetApLayerByTagName. TSTO, TSINT and TSTABLE are
         ' created with True, and TSTARGET with False and E_CanCreateOrAppend.
         pApLayers = New ApLayers

         'tsintersect from tslink
        pApLayer = pApLayers.Create("TSTO", True)
        pApLayers.Add(pApLayer, pApLayer.TagName) 'we need a key  as tagname


        ' KEYFROM, KEYTO, PCTFROM and PCTTO are the intersect fields read in the main loop. They
        ' are declared as must-exist doubles and checked again with FindField after resolution.
        pApLayer = pApLayers.Create("TSINT", True)
        pApFields = New ApFields

        pApField = pApFields.Create("KEYFROM", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, _
                  "KEYFROM", "KEYFROM", 10, 0)
        pApFields.Add(pApField, pApField.TagName) 'we need a key  as tagname

        pApField = pApFields.Create("KEYTO", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, _
                  "KEYTO", "KEYTO", 10, 0)
        pApFields.Add(pApField, pApField.TagName) 'we need a key  as tagname

        pApField = pApFields.Create("PCTFROM", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, _
                  "PCTFROM", "PCTFROM", 10, 0)
        pApFields.Add(pApField, pApField.TagName) 'we need a key  as tagname

        pApField = pApFields.Create("PCTTO", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, _
                  "PCTTO", "PCTTO", 10, 0)
        pApFields.Add(pApField, pApField.TagName) 'we need a key  as tagname

        pApLayer.Fields = pApFields

        pApLayers.Add(pApLayer, pApLayer.TagName)

        pApLayer = pApLayers.Create("TSTABLE", True, ApLayer.ApLayerType.TableLayer)
        pApLayers.Add(pApLayer, pApLayer.TagName)

        ' The target table's FEATUREID, VARID, TSTIME and TSVALUE names match the fixed field
        ' lookups done before inserting.
        pApLayer = pApLayers.Create("TSTARGET", False, ApLayer.ApLayerType.TableLayer, ApLayer.ApLayerCreation.E_CanCreateOrAppend)
        pApFields = New ApFields
        pApField = pApFields.Create("FEATUREID", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger, _
                               "FEATUREID", "FEATUREID", 8, 0, "FEATUREID", 0)
        pApFields.Add(pApField, pApField.TagName) 'we need a key  as tagname

        pApField = pApFields.Create("VARID", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger, _
                               "VARID", "VARID", 8, 0, "VARID", 0)
        pApFields.Add(pApField, pApField.TagName) 'we need a key  as tagname

        pApField = pApFields.Create("TSTIME", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDate, _
                             "TSTIME", "TSTIME", 22, 0, "TSTIME", 0)
        pApFields.Add(pApField, pApField.TagName) 'we need a key  as tagname

        pApField = pApFields.Create("TSVALUE", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, _
                           "TSVALUE", "TSVALUE", 12, 5, "TSVALUE", 1)
        pApFields.Add(pApField, pApField.TagName) 'we need a key  as tagname

        pApLayer.Fields = pApFields
        pApLayers.Add(pApLayer, pApLayer.TagName)

        ' Dialog settings keyed by resource strings: title, help file and topic, one column, the
        ' focus map name and the configuration node.
        sApResults = New dCollection
        sMapName = pApProgworkMgr.GetElementName(m_pMxDoc.FocusMap)
        sApResults.Add(m_caption, pApProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_Title))
        sXMLPath = pApProgworkMgr.GetFunctionParam(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), _
         K_FUNCTIONNAME, pApProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic), "", "")
        ' An empty configured help topic falls back to the caption before ConstructHelpTopic
        ' builds the topic.
        sXMLPath = IIf(sXMLPath = "", m_caption, sXMLPath)
        sXMLPath = ApConfigBasic.ConstructHelpTopic(sXMLPath)
        sApResults.Add(ApConfigTSMgr.helpFileName, pApProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
        sApResults.Add(sXMLPath, pApProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
        sApResults.Add(1, pApProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_nCols))
        sApResults.Add(sMapName, pApProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_MapName))
        sApResults.Add(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), pApProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))

        ' GetApLayersByCollection returns a collection of results; the key 0 holds the resolved
        ' layers. Nothing or an empty result aborts below.
        pApLayers = pApProgworkMgr.GetApLayersByCollection(pApLayers, sApResults).GetValue(0)
        If pApLayers Is Nothing Then
            bContinue = True
            GoTo CLEAN_UP
        End If

        If pApLayers.Count = 0 Then
            bContinue = True
            GoTo CLEAN_UP
        End If

        ' bSourcePolygon is fixed True here, so the averaging loop always takes its first branch
        ' and PCTFROM does not enter the sums.
        Dim bSourcePolygon As Boolean = True
        pApLayer = pApLayers.GetApLayerByTagName("TSTO")
        If pApLayer Is Nothing Then
            bContinue = True
            GoTo CLEAN_UP
        End If
        ' The TSTO layer; its feature class is the target set walked feature by feature.
        Dim pFeatureLayerName As IFeatureLayer = pApLayer.pLayer

        pApLayer = pApLayers.GetApLayerByTagName("TSINT")
        If pApLayer Is Nothing Then
            bContinue = True
            GoTo CLEAN_UP
        End If
        ' The intersect layer holds the key and percentage rows queried once per target feature. A
        ' layer that is not a feature layer makes this cast throw into the Catch block.
        Dim pFClass_Intersect As IFeatureClass = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass
        pFClass_targ = pFeatureLayerName.FeatureClass
        If pFClass_Intersect Is Nothing Or pFClass_targ Is Nothing Then
            bContinue = True
            MsgBox("IntersectFeatureLayer or ToFeatureLayer not found.", MsgBoxStyle.OkOnly, m_caption)
            GoTo CLEAN_UP

        End If

        '---------------------------------------------------------------
        ' Time Series Layers
        pApLayer = pApLayers.GetApLayerByTagName("TSTABLE")
        ' pApLayer now holds TSTABLE and is not reassigned afterwards, so it is also the layer
        ' passed to the processor as APLAYERTS.
        pTableSourceTS = pApLayer.pTable

        pApLayerTSTable = pApLayers.GetApLayerByTagName("TSTARGET")
        pTableDest = pApLayerTSTable.pTable
        If pTableSourceTS Is Nothing Or pTableDest Is Nothing Then
            bContinue = True
            MsgBox("TimeSeriesTable or TSToTable not found.", MsgBoxStyle.OkOnly, m_caption)
            GoTo CLEAN_UP
        End If

        ' The source table's workspace is handed to the type ID form and to the time-step query.
        Dim pWorkspace As IWorkspace = CType(pTableSourceTS, IDataset).Workspace
            sSourceWS = (CType(pTableSourceTS, IDataset).Name)
            sDestWS = (CType(pTableDest, IDataset).Name)
        ' These variables hold the dataset names of the two tables. Only when the names differ,
        ' ignoring case, is the user asked about existing target rows. MsgBox returns 6 for Yes,
        ' which removes them, and 2 for Cancel, which stops the run. No keeps them, so the new
        ' rows are appended.
        If UCase(sSourceWS) <> UCase(sDestWS) Then
                RowTotal = pTableDest.RowCount(Nothing)
                If RowTotal > 0 Then
                    retVal = MsgBox("Target Table: " & sDestWS & " has " & RowTotal & " records." & _
                                    vbCrLf & "Would you like to delete these existing records ?", MsgBoxStyle.YesNoCancel, m_caption)
                    If retVal = 6 Then
                        pApProgworkMgr.pUtils.Try2RemoveRecords(pTableDest, Nothing)
                    Else
                        If retVal = 2 Then
                            bContinue = True
                            GoTo CLEAN_UP
                        End If

                    End If
                End If

            End If

            ' Each target feature's HYDROID becomes the KEYTO value in the intersect query and the
            ' FEATUREID written out. The shape-field lookups serve only the existence check below,
            ' where any index below 0 stops the run without a message.
            iFromVarId = pFClass_targ.Fields.FindField("HYDROID")
            iFromTsTime = pFClass_targ.FindField(pFClass_targ.ShapeFieldName)


            iTypeIDFld = pFClass_Intersect.FindField(pFClass_Intersect.ShapeFieldName)

            iFromSP = pFClass_Intersect.FindField("KEYFROM")
            iToSP = pFClass_Intersect.FindField("KEYTO")
            iFromPct = pFClass_Intersect.FindField("PCTFROM")
            iToPct = pFClass_Intersect.FindField("PCTTO")

            If iFromVarId < 0 Or iFromTsTime < 0 Or iTypeIDFld < 0 Or iFromSP < 0 _
                       Or iToSP < 0 Or iFromPct < 0 Or iToPct < 0 Then
                bContinue = True
                GoTo CLEAN_UP
            End If

            pTSProcessor = New TSProcessor

            sFromField = pApProgworkMgr.GetFunctionParam(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), K_TSDisplay, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_FROMFIELD), "", "")
            sToField = pApProgworkMgr.GetFunctionParam(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), K_TSDisplay, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TOFIELD), "", "")
            ' Empty configured names fall back to HYDROID and FEATUREID here, and to VARID, TSTIME
            ' and TSVALUE for the source series fields below.
            sFromField = IIf(sFromField = "", "HYDROID", sFromField) 'FROMID
            sToField = IIf(sToField = "", "FEATUREID", sToField)
            ' The link joins FromField to ToField in the source time series table, which is
            ' identified by its dataset name.
            Dim slField As New TSLinkField
            slField.FromField = sFromField
            slField.ToField = sToField
            slField.ToTable = sSourceWS

            sSourceTSVarIdFld = pApProgworkMgr.GetFunctionParam(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), K_TSDisplay, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVARIDFIELD), "", "")
            sSourceTSTimeFld = pApProgworkMgr.GetFunctionParam(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), K_TSDisplay, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSTIMEFIELD), "", "")
            sSourceTSValueFld = pApProgworkMgr.GetFunctionParam(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), K_TSDisplay, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVALUEFIELD), "", "")

            sSourceTSVarIdFld = IIf(sSourceTSVarIdFld = "", "VARID", sSourceTSVarIdFld)
            sSourceTSTimeFld = IIf(sSourceTSTimeFld = "", "TSTIME", sSourceTSTimeFld)
            sSourceTSValueFld = IIf(sSourceTSValueFld = "", "TSVALUE", sSourceTSValueFld)

            '-------  Workaround for Timeseries Class
            Dim cArgsGet As New dCollection

            ' Arguments for TSProcessor.Init, keyed by the processor's parameter constants.
            ' APLAYERTSTO is the target table layer. The variable definition table name and its
            ' HYDROID and VARNAME fields are fixed here, not read from configuration.
            cArgsGet.Add(pApLayerTSTable, "APLAYERTSTO")
            cArgsGet.Add(pApLayer, "APLAYERTS")
            cArgsGet.Add(slField, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_LINKFIELD))
            cArgsGet.Add("VariableDefinition", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVARIABLEDEFINITIONTABLE))
            cArgsGet.Add("HYDROID", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVARIDVARDEFFIELD))
            cArgsGet.Add("VARNAME", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVARNAMEFIELD))
            cArgsGet.Add(sSourceTSTimeFld, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSTIMEFIELD))
            cArgsGet.Add(sSourceTSValueFld, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVALUEFIELD))
            cArgsGet.Add(ApConfigTSMgr.helpFileName, pApProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
            cArgsGet.Add(sXMLPath, pApProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))


            ' A nonzero result from Init ends the run without a message from this method.
            If pTSProcessor.Init(pApProgworkMgr, cArgsGet, False, m_caption) <> 0 Then
                bContinue = True
                GoTo CLEAN_UP
            End If


            ' Add the TypeIDs to the dropdown list of the form so user can select
            ' I turned off the option to run if only one TypeID
            Dim colTypeIDs As New Collection
            ' The code expects the form to store the chosen ID in colTypeIDs and raise TypeIDSet
            ' while shown modally. It is disposed right away because the choice already sits in
            ' the collection and in bTypeIDSet.
            TypeIDForm = New frmTypeID()
            TypeIDForm.Init(pTSProcessor, colTypeIDs, pWorkspace)
            TypeIDForm.ShowDialog()
            TypeIDForm.Dispose()
            'Set TypeID or quit

            If Me.bTypeIDSet Then
                ' Collection indexes start at 1, so this is the first ID the form stored.
                sTSTypeId = colTypeIDs.Item(1)
            Else
                bContinue = True
                GoTo CLEAN_UP
            End If
            TypeIDForm = Nothing

            Dim pDestWorkspace As IWorkspace = CType(pTableDest, IDataset).Workspace

            ' The count only feeds the progress messages. The first target feature is fetched
            ' before the loop so the While test can check it.
            lUniqueTSCnt = pFClass_targ.FeatureCount(Nothing)
            pIFeatCurS = pFClass_targ.Search(Nothing, False)

            pFeat_FromRS = pIFeatCurS.NextFeature


            '----------------2 - loop  thru the hydro network----------------
            lUniqueTSCnt = pFClass_targ.FeatureCount(Nothing)

            ' grab all time steps and put them into an array
            pUniqueTSTypeIds = pTSProcessor.GetUniqueTimeStepsFGDB(sTSTypeId, pTableSourceTS, pWorkspace, pApProgworkMgr)
            ' Time steps are copied into a zero-based string array. With an empty collection the
            ' array is empty and intUniqueTSMax is -1, so no rows are written for any feature.
            ReDim uniqueTimeSteps(pUniqueTSTypeIds.Count - 1)
            iRowCnt = 0
            For Each cObjUniqueTimeSteps In pUniqueTSTypeIds
                uniqueTimeSteps(iRowCnt) = CStr(cObjUniqueTimeSteps)
                iRowCnt += 1
            Next
            iRowCnt = 0

            Dim intUniqueTSMax As Long
            intUniqueTSMax = pUniqueTSTypeIds.Count - 1

            If iRunDebug = 0 Then
                pMouseCursor = New MouseCursor
                pMouseCursor.SetCursor(2)
            End If

            ' Rows go into an edit session on the target workspace without undo. The Finally block
            ' stops the operation and saves, so rows already inserted are kept even after a cancel
            ' or an error.
            pWorkspaceEdit = CType(CType(pTableDest, IDataset).Workspace, IWorkspaceEdit)
            pWorkspaceEdit.StartEditing(False)
            pWorkspaceEdit.StartEditOperation()


        ' A buffered insert cursor holds rows until Flush, which the Finally block calls. One row
        ' buffer is reused for every insert, and each insert sets all four fields, so no value
        ' carries over between rows.
        pIFeatCurDest = pTableDest.Insert(True)
        pRowBuff = pTableDest.CreateRowBuffer

        ' Destination fields are looked up by the fixed field names of the target table, so the
        ' configured source field names may differ from them.
        iDestTsValueFld = pTableDest.Fields.FindField("TSVALUE")
        iDestTsTimeFld = pTableDest.Fields.FindField("TSTIME")
        iDestFeatureIdFld = pTableDest.Fields.FindField("FEATUREID")
        iDestTypeIdFld = pTableDest.Fields.FindField("VARID")

        Dim pCancel As ITrackCancel

        ' The cancel tracker is polled once per target feature. DoEvents lets pending window
        ' messages run before the loop starts.
        pCancel = New CancelTracker
        System.Windows.Forms.Application.DoEvents()
            While Not pFeat_FromRS Is Nothing
                If Not pMouseCursor Is Nothing Then
                    pMouseCursor.SetCursor(2)
                End If

            ' A fresh holder set per target feature keeps one feature's source series out of the
            ' next feature's averages.
            pTS = New TSHolders

                iFRSID = pFeat_FromRS.Value(iFromVarId)
                iRowCnt += 1
                If pCancel.Continue = False Then
                    ShowMsg("Cancelled on processing " & iRowCnt & " of " & lUniqueTSCnt & " features.")
                    bContinue = True
                    GoTo CLEAN_UP
                End If
                pQueryFilter = New QueryFilter
                ' KEYTO is compared as a number, so the clause reads like KEYTO=1234 with no
                ' quotes.
                pQueryFilter.WhereClause = "KEYTO=" & CStr(iFRSID)
                pIFeatCur = pFClass_Intersect.Search(pQueryFilter, False)
                pFeat_FromHydro = pIFeatCur.NextFeature

            While Not pFeat_FromHydro Is Nothing


                ' Each intersect row names a source feature by KEYFROM, with the KEYTO, PCTTO and
                ' PCTFROM values kept on its holder.
                iHYDROID = pFeat_FromHydro.Value(iFromSP)

                pHolder = New TSHolder

                pHolder.FromKey = iHYDROID    'from id
                pHolder.ToKey = pFeat_FromHydro.Value(iToSP)    'to ID
                pHolder.PctTo = pFeat_FromHydro.Value(iToPct)
                pHolder.PctFrom = pFeat_FromHydro.Value(iFromPct)

                ' Loads the source series for this KEYFROM and the chosen type ID into the holder,
                ' using the configured source field names.
                pHolder.SetTSValues4TypeFID(pTableSourceTS, sTSTypeId, CStr(iHYDROID), _
                                                     sSourceTSVarIdFld, sSourceTSTimeFld, _
                                                     sSourceTSValueFld, "FEATUREID")

                pTS.AddValue(pHolder)

                ShowMsg("Processing " & iRowCnt & " of " & lUniqueTSCnt & " features. keyTo=" & iFRSID & " keyFrom=" & iHYDROID & " Holders= " & pTS.Count & " nValues=" & pHolder.Values.Count & " Total TSCnt=" & iTSCnt)

                pFeat_FromHydro = pIFeatCur.NextFeature
            End While

                ' The per-feature cursor is released and collected before the next query, so open
                ' COM cursors do not accumulate across many features.
                If Not pIFeatCur Is Nothing Then
                    Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pIFeatCur)
                    pIFeatCur = Nothing
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                End If

            '===========================================================================
            ' now with all  TSVals in holder, let's write out the dest recs
            For lTimeStep = 0 To intUniqueTSMax
                ' Values are averaged per time step with PCTTO as the weight. Holders with PCTTO
                ' 0.6 and 0.4 and values 10 and 20 give (6 + 8) / 1.0 = 14. If only the first has
                ' the step, the result is 6 / 0.6 = 10. If none has it, -0.01 is written.
                sCurrTimeStep = uniqueTimeSteps(lTimeStep)
                dTypeFIDValue = 0
                dtsValue = 0.0
                If pTS.Count > 0 Then
                    For Each pHolder In pTS
                        Try
                            ' A holder without this time step may throw or return Nothing; both
                            ' count as missing and add no weight.
                            tsval = pHolder.Values.GetValue(sCurrTimeStep)
                        Catch ex As Exception
                            tsval = Nothing
                        End Try
                        If tsval IsNot Nothing Then
                            If bSourcePolygon Then
                                dtsValue = dtsValue + tsval.Value * pHolder.PctTo
                                dTypeFIDValue = dTypeFIDValue + pHolder.PctTo
                            Else
                                dtsValue = dtsValue + tsval.Value * pHolder.PctTo * pHolder.PctFrom
                                dTypeFIDValue = dTypeFIDValue + pHolder.PctTo
                            End If
                        End If
                    Next

                End If


                If dTypeFIDValue <> 0 Then
                    dtsValue = dtsValue / dTypeFIDValue
                Else
                    dtsValue = -0.01
                End If

                ' One row per time step per target feature: 50 features and 24 steps give 1200
                ' rows, counted in iTSCnt.
                pRowBuff.Value(iDestTsValueFld) = dtsValue
                pRowBuff.Value(iDestTsTimeFld) = sCurrTimeStep
                pRowBuff.Value(iDestFeatureIdFld) = iFRSID
                pRowBuff.Value(iDestTypeIdFld) = sTSTypeId
                pIFeatCurDest.InsertRow(pRowBuff)
                iTSCnt = iTSCnt + 1
            Next

                ShowMsg("Updating " & iRowCnt & " of " & lUniqueTSCnt & " features. Last dValue=" & dtsValue)

                ' Advances to the next target feature; the outer loop ends when the cursor returns
                ' Nothing.
                pFeat_FromRS = pIFeatCurS.NextFeature


            End While

            If Not pIFeatCurS Is Nothing Then
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pIFeatCurS)
                pIFeatCurS = Nothing
            End If

            ShowMsg("Processing " & iRowCnt & " of " & lUniqueTSCnt & " features. Total TSCnt=" & iTSCnt)


' Label at the end of the Try. Every GoTo lands here, skips the remaining work and continues into
' Finally.
CLEAN_UP:
        Catch ex As Exception
            ' Logged with the -620 tag. bContinue suppresses the success message.
            ApConfigBasic.write2Log("DoValueTransfer,-620 " & ex.ToString, False)
            bContinue = True
            MsgBox("Transfer Value operation did not complete: " & ex.Message, MsgBoxStyle.OkOnly, m_caption)
        Finally
            ' Flush writes the buffered rows. A flush failure is logged with -621 and suppresses
            ' the success message, and the cursor is still released.
            If Not pIFeatCurDest Is Nothing Then
                Try
                    pIFeatCurDest.Flush()
                Catch exFlush As Exception
                    ApConfigBasic.write2Log("DoValueTransfer,-621 " & exFlush.ToString, False)
                    bContinue = True
                End Try
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pIFeatCurDest)
                pIFeatCurDest = Nothing
            End If
            If Not pWorkspaceEdit Is Nothing Then
                pWorkspaceEdit.StopEditOperation()
                pWorkspaceEdit.StopEditing(True)
            End If

            If iRunDebug = 0 Then
                If Not pMouseCursor Is Nothing Then
                    pMouseCursor.SetCursor(0)
                End If
            End If

            ' Releases cursors left open by an early jump; on normal completion both are already
            ' Nothing.
            If Not pIFeatCur Is Nothing Then
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pIFeatCur)
                pIFeatCur = Nothing
            End If

            If Not pIFeatCurS Is Nothing Then
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pIFeatCurS)
                pIFeatCurS = Nothing
            End If

            pApProgworkMgr = Nothing
            sApResults = Nothing

            If iRunDebug = 0 Then
                If Not pMouseCursor Is Nothing Then
                    pMouseCursor.SetCursor(0)
                End If
            End If
            System.GC.Collect()
        End Try
        ' Elapsed time is computed from lStartTicks with 10,000,000 ticks per second, the .NET
        ' tick rate, and shown with two decimals in seconds.
        If Not bContinue Then
            MsgBox("Transfer Value operation successfully completed." & vbCrLf & vbCrLf & _
                   "Processing Time: " & ApConfigBasic.GetDSMsg(lStartTicks, -1L, 10000000L, "0.00", "s"), MsgBoxStyle.OkOnly, "Transfer Value")
        End If


    End Sub

   'Show message on status bar
   Public Sub ShowMsg(ByVal strMsg As String)
      ' Writes to pane 0 and makes the status bar visible if it was hidden. Before the first click
      ' has cached pStatusBar, it does nothing.
      If Not pStatusBar Is Nothing Then
         pStatusBar.Message(0) = strMsg 'get the main message pane (first in the list onthe status bar)
         If pStatusBar.Visible = False Then
            pStatusBar.Visible = True
         End If
      End If
   End Sub

   ''' <summary>
   ''' Raised by the form while ShowDialog runs. DoValueTransfer reads bTypeIDSet after the dialog
   ''' returns to decide whether to continue.
   ''' </summary>
   Private Sub TypeIDForm_TypeIDSet(ByRef bSet As Boolean) Handles TypeIDForm.TypeIDSet

      bTypeIDSet = bSet

   End Sub
End Class
End Namespace
