' Adds an ArcMap command that exports layer data to Excel, either driven by a configured
' "ExportToExcel" function or through a single generic layer. OnClick asks which mode to use. In
' configured mode it resolves a configuration node from ApUtilitiesConfig.xml, makes sure that
' node holds the function, copies its parameters into a hashtable and builds the layer list from
' the function's layers node. FindLayers then passes the list and dialog settings to
' GetApLayersByCollection and replaces the list with the result. Only a zero result from
' FindLayers starts ExportApLayers2Excel, which gets the parameters, or Export2ExcelSimpleR, which
' does not.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.IO
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports System.Xml
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.IO.File
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApXMLCtrl
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApDataWork

''' <summary>
''' The ComClass constants fix the COM identities under which ArcMap finds this command, so they
''' must not change between builds.
''' </summary>
<ComClass(ApExportDataToExcel.ClassId, ApExportDataToExcel.InterfaceId, ApExportDataToExcel.EventsId), _
 ProgId("ESRI.PRIREFEN.ApUtilities.ApExportDataToExcel")> _
Public NotInheritable Class ApExportDataToExcel
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "7ffdcf36-d657-4fc0-91c8-ab5cf82bd79b"
    Public Const InterfaceId As String = "b2dddbde-c822-4cf5-8cd3-6e58fa47adc3"
    Public Const EventsId As String = "86a9fbcb-0f3e-4895-9ebf-46b814bfa46c"
#End Region

    'class members
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_helpTopic As String
    ''' <summary>
    ''' Empty until the first configured click resolves it; later clicks reuse it and skip the
    ''' lookup, and FindLayers passes it on as the configuration node name.
    ''' </summary>
    Private m_ConfigNodeName As String
    ''' <summary>
    ''' Holds the parameter values read in OnClick's configured branch; the block-level local
    ''' declared inside the first-click lookup hides it only within that block.
    ''' </summary>
    Dim s As String


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, adding the class to ArcMap's command category.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces emit literal braces, giving a key of the form
        ' HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommands.Register files the class under the ArcMap commands component category so
        ' ArcMap lists the command.
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    'constructor
    Public Sub New()
        MyBase.New()
        'base class members
        '
        MyBase.m_category = "ApUtilities"
        MyBase.m_caption = "Export To Excel"    'localizable text
        MyBase.m_message = "Export GIS Data to Excel" 'localizable text
        MyBase.m_toolTip = "Export To Excel"
        MyBase.m_name = Me.GetType().Name
    End Sub

    'implementation
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With no hook, neither the application nor the enabled flag is set here.
        If hook IsNot Nothing Then

            m_app = hook
            'disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
        'default values
        '
        m_helpID = 161
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = MyBase.m_caption
        ' Trims the caption and turns spaces into underscores, so "Export To Excel" becomes
        ' "::/ARCHYDRO_rtf/Export_To_Excel".
        m_helpTopic = "::/ARCHYDRO_rtf/" + Strings.Replace(Trim(m_helpTopic), " ", "_")
    End Sub
    Public Overrides Sub OnClick()
        Dim xConfignode As XmlNode
        Dim xLayersNode As XmlNode = Nothing
        Dim xNode1 As System.Xml.XmlNode
        Dim apProgMgr As ApProgworkMgr
        Dim fldValues As Hashtable
        Dim lAppLayers As ApLayers
        Dim lAppLayer As ApLayer
        Dim bConfigNotAvailible = False

        Try
            apProgMgr = apConfigWork.apProgMgr

            ' Yes takes the unconfigured path, No takes the configured path, and Cancel ends the
            ' click.
            Dim answer As MsgBoxResult = MsgBox("Export to Excel without configuration control?", vbYesNoCancel, "Export Dataset To Excel.")
            If answer = vbCancel Then Exit Sub
            If answer = vbNo Then
                bConfigNotAvailible = False
                ' The node lookup runs only while no configuration node name is known yet.
                If m_ConfigNodeName = "" Then
                    Dim s As String
                    s = ApConfig.get_ConfigNodeName("ApUtilitiesConfig.xml")
                    ' An empty node name means the utilities configuration is not loaded yet, so
                    ' it is loaded and the name is read again.
                    If s = "" Then
                        Call ApConfig.initConfig("ApUtilitiesConfig.xml", False, "Ap", 0, "")
                        s = ApConfig.get_ConfigNodeName("ApUtilitiesConfig.xml")
                    End If
                    '
                    xConfignode = apProgMgr.GetFunctionNode(s, "ExportToExcel")
                    ' TARGETCONFIG can point the function at another configuration node; when it
                    ' is empty the utilities node itself is used.
                    m_ConfigNodeName = apProgMgr.GetFunctionParam(s, "ExportToExcel", "TARGETCONFIG")
                    If m_ConfigNodeName = "" Then
                        m_ConfigNodeName = s
                    End If
                    xLayersNode = apProgMgr.GetFunctionNode(m_ConfigNodeName, "ExportToExcel")
                    If xLayersNode Is Nothing Then
                        ' When the target node lacks the function, a deep clone of the template is
                        ' appended under its functions parameter node, so later lookups find it
                        ' there; a missing template makes CloneNode throw, and the catch below
                        ' shows that error.
                        xLayersNode = apProgMgr.GetProgramParamNode(m_ConfigNodeName, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ApFunctions), , False).AppendChild(xConfignode.CloneNode(True))
                    End If
                Else
                    ' xLayersNode is still Nothing from its declaration here, so this lookup runs
                    ' on every click after the first.
                    If xLayersNode Is Nothing Then
                        xLayersNode = apProgMgr.GetFunctionNode(m_ConfigNodeName, "ExportToExcel")
                    End If
                End If

                If Not xLayersNode Is Nothing Then
                    ' Each key matches the parameter name it was read from; Hashtable.Add would
                    ' throw on a repeated key, and all keys here differ.
                    fldValues = New Hashtable()
                    s = apProgMgr.GetFunctionParam(m_ConfigNodeName, "ExportToExcel", "EXCELFILELOCATION")
                    fldValues.Add("EXCELFILELOCATION", s)
                    s = apProgMgr.GetFunctionParam(m_ConfigNodeName, "ExportToExcel", "EXCELWORKSHEET")
                    fldValues.Add("EXCELWORKSHEET", s)
                    s = apProgMgr.GetFunctionParam(m_ConfigNodeName, "ExportToExcel", "EXPORTFIELDNAME")
                    fldValues.Add("EXPORTFIELDNAME", s)
                    s = apProgMgr.GetFunctionParam(m_ConfigNodeName, "ExportToExcel", "FLDASROW")
                    fldValues.Add("FLDASROW", s)
                    s = apProgMgr.GetFunctionParam(m_ConfigNodeName, "ExportToExcel", "EXCELVISIBLE")
                    fldValues.Add("EXCELVISIBLE", s)
                    s = apProgMgr.GetFunctionParam(m_ConfigNodeName, "ExportToExcel", "DOSAVEAS")
                    fldValues.Add("DOSAVEAS", s)
                    s = apProgMgr.GetFunctionParam(m_ConfigNodeName, "ExportToExcel", "CODE2RUN")
                    fldValues.Add("CODE2RUN", s)

                    '
                    s = apProgMgr.GetFunctionParam(m_ConfigNodeName, "ExportToExcel", apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
                    ' An empty help topic falls back to the caption before ConstructHelpTopic
                    ' turns it into the full topic.
                    If s = "" Then s = MyBase.m_caption
                    m_helpTopic = s
                    m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
                    ' The topic is stored under the same resource key used to read it, so the
                    ' exporter receives it with the other parameters.
                    fldValues.Add(apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic), m_helpTopic)
                    xNode1 = apProgMgr.GetFunctionParamNode(m_ConfigNodeName, "ExportToExcel", apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_LayersNode))
                    ' The layers come from the function's layers parameter node and are keyed by
                    ' each layer's TagName.
                    lAppLayers = apProgMgr.GetApLayers(xNode1, "TagName")
                Else
                    ' Without a function node the click falls back to the simple export with one
                    ' generic layer, and no parameters are passed.
                    bConfigNotAvailible = True

                    fldValues = Nothing
                    lAppLayers = New ApLayers()

                    lAppLayer = lAppLayers.Create("Export2Excel", True, ApLayer.ApLayerType.AnyLayer, ApLayer.ApLayerCreation.E_CanNotCreate, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, False, "Export2Excel", "Layer to export")
                    ' The same RECINDEX=1 parameter is set on both generic layers built in
                    ' OnClick.
                    lAppLayer.AdditionalParams = "RECINDEX=1"
                    lAppLayers.Add(lAppLayer, lAppLayer.TagName)
                End If

                ' Every configured or fallback layer is marked as input, and each of its fields
                ' gets MustExist 2 and is no longer required.
                For Each lAppLayer In lAppLayers.Values
                    lAppLayer.ForInput = True
                    For Each fld As ApFramework.ApField In lAppLayer.Fields.Values
                        fld.MustExist = 2
                        fld.Required = False
                    Next
                Next
            Else
                ' The unconfigured path uses one generic layer of any type that can't be created,
                ' then goes to the simple export.
                fldValues = Nothing
                lAppLayers = New ApLayers()

                lAppLayer = lAppLayers.Create("Export2Excel", True, ApLayer.ApLayerType.AnyLayer, ApLayer.ApLayerCreation.E_CanNotCreate, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, False, "Layer to export")
                lAppLayer.AdditionalParams = "RECINDEX=1"
                lAppLayers.Add(lAppLayer, lAppLayer.TagName)
                bConfigNotAvailible = True
            End If

            ' The export runs only when FindLayers returns 0; return 1 ends the click silently
            ' and return 2 ends it after an error message.
            If FindLayers(lAppLayers) = 0 Then
                ' The flag picks the exporter: the simple one for the generic layer, or the
                ' parameter-driven one for configured layers.
                If bConfigNotAvailible Then
                    Call ApConfigUtils.Export2ExcelSimpleR(lAppLayers)
                Else
                    Call ApConfigUtils.ExportApLayers2Excel(lAppLayers, fldValues)
                End If
            End If

        Catch ex As Exception
            ' Any exception raised during the click ends up here and is shown with the command's
            ' title.
            MsgBox(ex.Message, vbExclamation, "Export Dataset To Excel.")
        End Try
    End Sub


    ''' <summary>
    ''' Packs the title, help settings, minimum layer count, map name and configuration node name
    ''' into a dCollection keyed by resource strings. It then calls GetApLayersByCollection and
    ''' reads item "0" as the resolved layers and item "1" as an ApError. The result is 0 on
    ''' success, 1 for the error whose message is "20000", and 2 after showing any other error.
    ''' </summary>
    Private Function FindLayers(ByRef cApLayers As ApLayers) As Integer
        'Load ApLayers collection with required ApLayers from ConfigNodelist
        Dim vRet As Integer
        Dim dCollection As ApFramework.dCollection
        Dim apProgmgr As ApProgworkMgr
        Dim fCollection As ApFramework.dCollection

        Try
            apProgmgr = apConfigWork.apProgMgr

            vRet = 0
            dCollection = New ApFramework.dCollection
            dCollection.Add(Me.m_caption, apProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_Title))
            dCollection.Add(ApConfig.helpFileName, apProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
            dCollection.Add(m_helpTopic, apProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic)) 'helpTopic
            ' The value 1 is stored under the E_nCols key.
            dCollection.Add(1, apProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_nCols)) 'MinLayers
            dCollection.Add(apProgmgr.pMap.Name, apProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_MapName))
            dCollection.Add(m_ConfigNodeName, apProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))
            fCollection = apProgmgr.GetApLayersByCollection(cApLayers, dCollection)

            ' Because the parameter is ByRef, the caller's layer list is replaced here, even when
            ' item "0" is Nothing.
            cApLayers = fCollection.GetValue("0")
            If cApLayers Is Nothing Then
                Dim err As ApError
                err = fCollection.GetValue("1")

                If Not err Is Nothing Then
                    ' Only the error whose message is exactly "20000" ends the call quietly with
                    ' 1; every other ApError is rethrown.
                    If err.Message = CStr(20000) Then
                        vRet = 1
                    Else
                        Throw err
                    End If
                Else
                    ' A missing result with no ApError also counts as a failure, and the catch
                    ' turns it into return value 2.
                    Throw New ApplicationException("OtherErrors")
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Export Dataset To Excel.")
            vRet = 2
        End Try

        ' vRet stays 0 only when item "0" held a layer collection.
        Return vRet

    End Function
End Class
