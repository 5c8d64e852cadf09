' An ArcMap command that fills attribute fields of impact point features by running one configured
' custom operation per parameter field and writing the formatted results back to each point.
' OnClick reads the active dataset and the PointParams field list from the ArcHydroTools XML
' configuration into m_paramApFields. ComputePointParamsWp gathers the layers those fields need,
' lets the framework resolve them, and hands the result to ComputePointParamsWk.
' ComputePointParamsWk binds the layers to the fields, creates an operator per field, and walks
' the point cursor inside an edit session, calling ExtParametersByPoint for each feature. When a
' field layer is marked USEINDEXLAYER, each point is first located in a cataloging-unit polygon
' layer to pick the local geodatabase whose layers feed the fields. ComputePointParamsWk reads
' m_map, m_activenode and m_bHasIndexedLayer, so OnClick and ComputePointParamsWp must run before
' it.
Imports System.Data
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports System
Imports System.IO
Imports System.Data.SqlClient
Imports System.Collections
Imports System.Xml
Imports System.Windows.Forms
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools

''' <summary>
''' The Guid here matches ClassId below, so COM registration and the exposed constant refer to the
''' same class.
''' </summary>
<Guid("271f0073-c046-4edc-8021-912fe3ecad8f"), ClassInterface(ClassInterfaceType.None)> _
Public Class ComputePointParameter
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    ''' <summary>
    ''' Parameter field definitions loaded by OnClick from the ApFields node of the PointParams
    ''' function; each field's additional params carry COMPMETHOD, CUSTOPNAME, FORMAT and optional
    ''' APLAYER entries.
    ''' </summary>
    Dim m_paramApFields As ApFields
    ''' <summary>
    ''' Maps each parameter field's TagName to its COMPMETHOD string; rebuilt on every run, so a
    ''' duplicate TagName in the configuration makes Hashtable.Add throw and aborts the run.
    ''' </summary>
    Dim m_paramCompMethods As Hashtable
    ''' <summary>
    ''' Set in ComputePointParamsWp when any field layer carries USEINDEXLAYER, and read by
    ''' ComputePointParamsWk to decide whether the CUPolygon lookup and per-point layer rebinding
    ''' happen.
    ''' </summary>
    Dim m_bHasIndexedLayer As Boolean
    ''' <summary>
    ''' Folder holding the per-unit data, taken from the DataPath node or chosen by the user, and
    ''' normalised to end with a backslash before use.
    ''' </summary>
    Dim m_globaldatapath As String
    ''' <summary>
    ''' Value of the ActiveNode attribute; it selects which ApFunctionDataset the XPath queries in
    ''' OnClick and ComputePointParamsWk read from.
    ''' </summary>
    Dim m_activenode As String
#Region "COM Registration Function"
    'Do not make any function calls in these functions.
    <ComRegisterFunction()> Public Overloads Shared Sub Reg(ByVal regKey As String)
        'Register the base class
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Removes the command from the ArcMap commands category that Reg added it to.
    ''' </summary>
    <ComUnregisterFunction()> Public Overloads Shared Sub Unreg(ByVal regKey As String)
        'Unregister the base class
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Same GUID as the class attribute; InterfaceId and EventsId are exposed alongside it for COM.
    ''' </summary>
    Public Const ClassId As String = "271f0073-c046-4edc-8021-912fe3ecad8f"
    Public Const InterfaceId As String = "69036102-9c07-4270-a3be-aa1b88664f0c"
    Public Const EventsId As String = "c42e480c-78f0-401d-8dc5-ce5044bfe572"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen
    Private m_helpTopic As String

    ''' <summary>
    ''' Sets only the captions and name of the command; the ArcMap objects are bound later in
    ''' OnCreate and OnClick.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Characterize Impact Point"
            m_category = "ImpactAnalysis"
            m_message = "Characterize Impact Point"
            m_toolTip = "Characterize Impact Point"
            m_name = "CharacterizeImpactPoint"

        Catch ex As Exception
            ' A failure here is shown rather than rethrown, so the command still loads with
            ' whatever captions were set.
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
    ''' <summary>
    ''' Binds the application only when hooked into ArcMap; for any other hook type the fields stay
    ''' Nothing and OnClick would fail on m_app.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                ' Initialises the shared configuration from ArcHydroTools.xml, which later
                ' supplies the help file name and the config node name used in every XPath query.
                ApHydro.ApConfig.init(m_app, "ArcHydroTools.xml")
                m_helpFile = ApHydro.ApConfig.helpFileName

                m_helpTopic = "Characterize Impact Point"
                ' Falls back to the caption if the topic is empty, then lets the framework turn
                ' the text into its help topic form.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)

                m_helpID = 243
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub
    ''' <summary>
    ''' Runs the whole workflow: check the framework and document, read configuration, then compute
    ''' through ComputePointParamsWp.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ' The framework's program manager supplies the XML manager, layer dialog and editor
            ' used throughout, so nothing can run without it.
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            ' A False return from the saved-document check stops the command.
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False) = False Then Exit Sub

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_mouseCursor = New MouseCursor
            ' The focus map is also used as the active view so the refresh at the end of
            ' ComputePointParamsWk redraws it.
            m_activeView = m_map
            Dim pNode As XmlNode = Nothing
            Dim strPath As String = "FrameworkConfig" & "/" & ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml") & _
                                               "/" & "ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"

            ' Reads the ImpactAnalysis dataset list; its ActiveNode attribute names the dataset
            ' whose PointParams fields are used below.
            pNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(strPath, Nothing)
            m_activenode = ApConfigWork.apProgMgr.XMLMgr.GetAttributeValue(pNode, "ActiveNode", Nothing)

            ' Builds the path to the ApFields of the PointParams function inside the active
            ' dataset; if ActiveNode is empty or wrong the query finds nothing and the run stops
            ' below.
            strPath = "FrameworkConfig" & "/" & ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml") & _
                                     "/" & "ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='PointParams']" & _
                                     "/" & "ApFields[@TagName='ApFields']"

            pNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(strPath, Nothing)

            If pNode IsNot Nothing Then
                m_paramApFields = ApConfigWork.apProgMgr.GetApFields(pNode)
            Else
                MsgBox("PointParams node not defined under ApFunctions!")
                Exit Sub
            End If

            ' Passing 0 means the result or error text is shown to the user.
            Call ComputePointParamsWp(0)


        Catch ex As Exception
            ' A message equal to the text 20000 is treated as a quiet cancel and not shown; every
            ' other message is displayed.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' The command is always enabled; the readiness checks happen in OnClick instead.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property
    '*****************************************************************************
    'Subroutine: ComputePointParamsWp
    'Description: Compute the parameters for the impact points
    'Parameters:
    '  : silent
    '*****************************************************************************
    Private Sub ComputePointParamsWp(Optional ByVal silent As Integer = 0)
        ' Builds the list of layers to request from the user, splits out index-driven layers,
        ' resolves the layers through the framework dialog, and runs ComputePointParamsWk on them.
        Dim strMsg As String
        Try
            Dim apLayers As ApLayers = New ApLayers
            ' Holds the layers whose data source is chosen per point from the cataloging unit, so
            ' they are kept out of the dialog request.
            Dim apLayersIndexed As New ApLayers

            ' The point layer must already exist as a simple point feature class; its tag "Point"
            ' is how ComputePointParamsWk finds it again.
            Dim pApLayerPoint As ApLayer = apLayers.Create("Point", True, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApMustExist, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "ImpactPoint", "Impact Point", "Impact Point")
            Dim pApfieldsPoint As ApFields = pApLayerPoint.Fields
            ' HYDROID is added to the requested fields and created if the layer lacks it.
            Dim pApField As ApField = pApfieldsPoint.Create("HYDROID", ApField.ApFieldMustExist.ApCreateIfNotExist, esriFieldType.esriFieldTypeInteger)
            pApfieldsPoint.Add(pApField, pApField.TagName)
            apLayers.Add(pApLayerPoint, pApLayerPoint.TagName)

            Me.m_paramCompMethods = New Hashtable
            m_bHasIndexedLayer = False

            Dim dCompMethod As dCollection

            ' For each configured parameter: allow nulls, add required fields to the point layer
            ' so the framework checks or creates them, record its COMPMETHOD, and collect the
            ' layers it reads.
            For Each pApField In m_paramApFields.Values
                pApField.AllowNull = 1
                If pApField.Required Then
                    pApfieldsPoint.Add(pApField, pApField.TagName)
                End If
                dCompMethod = pApField.GetAdditionalParams("", ";", "=", False)
                m_paramCompMethods.Add(pApField.TagName, dCompMethod.GetValueString("COMPMETHOD", ""))
                Dim pApLayers As ApLayers = pApField.ApLayers
                If pApLayers IsNot Nothing Then
                    If pApLayers.Count > 0 Then
                        Dim pApLayer As ApLayer
                        For Each pApLayer In pApLayers.Values
                            ' A layer with any non-empty USEINDEXLAYER value goes to the indexed
                            ' set; all others are requested from the user through apLayers.
                            If pApLayer.GetAdditionalParams("", ";", "=", False).GetValueString("USEINDEXLAYER", "") <> "" Then
                                apLayersIndexed.Add(pApLayer, pApLayer.TagName)
                                m_bHasIndexedLayer = True
                            Else
                                apLayers.Add(pApLayer, pApLayer.TagName)
                            End If
                        Next
                    End If
                ElseIf dCompMethod IsNot Nothing Then
                    If Trim(dCompMethod.GetValueString("APLAYER", "")) <> "" Then
                        Dim pApLayer As ApLayer
                        pApLayer = apLayers.Create(dCompMethod.GetValueString("APLAYER", ""), True, ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApMustExist)
                        apLayers.Add(pApLayer, pApLayer.TagName)
                    End If
                End If
            Next

            ' Index-driven layers need the CUPolygon layer, whose NAME field gives the unit that
            ' locates each point's data.
            If m_bHasIndexedLayer Then
                Dim pApLayer As ApLayer = apLayers.Create("CUPolygon", True)
                Dim pApfields As ApFields = pApLayer.Fields
                pApField = pApfields.Create("NAME", ApField.ApFieldMustExist.ApMustExist)
                pApfields.Add(pApField, pApField.TagName)
                apLayers.Add(pApLayer, pApLayer.TagName)
            End If

            ' Settings for the framework layer dialog, each keyed by a resource string: title,
            ' help file and topic, multiple-selection flag, map name and config node name.
            Dim pdcollection As dCollection = New dCollection
            pdcollection.Add(Caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApLayersTitle))
            pdcollection.Add(ApHydro.ApConfig.AppPath & ApHydro.ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.HelpFilename))
            pdcollection.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.HelpTopic))
            pdcollection.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.SelectMultipleApLayers))
            pdcollection.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.MapName))
            pdcollection.Add(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.UsedToFindConfigNode))

            ' The returned collection holds the resolved layers at position 0 and an error object
            ' at position 1; Nothing means the request failed outright.
            pdcollection = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, pdcollection)

            If pdcollection Is Nothing Then
                strMsg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(strMsg)
            End If

            apLayers = pdcollection.GetValue(0)
            If apLayers Is Nothing Then
                ' No layers and an error whose message is 20000 ends the run without a message;
                ' any other error is reported with its text.
                Dim pApError As ApError = pdcollection.GetValue(1)
                If pApError IsNot Nothing Then
                    strMsg = "Problem with input themes.  Operation cancelled!"
                    If CType(pApError, Exception).Message <> CStr(20000) Then
                        strMsg = pApError.ToString & " " & strMsg
                        Throw New ApplicationException(strMsg)
                    End If
                End If
            ElseIf apLayers.Count = 0 Then
                strMsg = "Problem with input layers,Operation cancelled!"
                Throw New ApplicationException(strMsg)
            Else

                Dim strError As String

                ' ComputePointParamsWk returns either a success text or an error text; both are
                ' shown only when silent is 0.
                strError = ComputePointParamsWk(apLayers, Caption, m_paramApFields, apLayersIndexed)

                If strError <> "" Then
                    If silent = 0 Then MsgBox(strError, MsgBoxStyle.Information, Caption)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "ComputePointParameterWp")
        End Try
    End Sub
    '********************************************************************************************
    'Function: ComputePointParamsWk
    'Description:  Computes the parameters for the selected features of the point layer
    'Parameters: 
    '
    '
    '********************************************************************************************
    Public Function ComputePointParamsWk(ByVal apLayers As ApLayers, ByVal title As String, ByVal cApFields As ApFields, Optional ByVal apLayersIndexed As ApLayers = Nothing) As String
        ' Holds the text returned to the caller; it stays Nothing, which VB compares equal to "",
        ' when the run exits early without a message.
        Dim sError As String
        Dim strMsg As String
        Dim pApLayer As ApLayer
        Dim pFLayer As IFeatureLayer
        Dim pFClass As IFeatureClass
        Dim pFCursor As IFeatureCursor
        Dim pIDWS As IWorkspace
        Dim pSelectionSet As ISelectionSet = Nothing
        Dim bNoSelection As Boolean
        Dim number As Long
        Dim sFunction As String
        Dim pAPFClass As IFeatureClass
        Dim pApFieldHucCode As ApField
        Dim pSRCUPolygon As ISpatialReference
        Dim bUseDifferentSR As Boolean
        Dim spathCU As String
        Dim sDataPath2 As String
        Dim sDataPath3 As String
        ' Supporting data shared by all operators: MAP, PROGMGR, CAPFIELDS, the current feature
        ' under PFEATURE, and any MSG text read after the loop.
        Dim dBasinParams As New dCollection
        Dim pExtractParams As New WshpTools.ExtractParams
        Try
            ' The point layer is found by the tag set in ComputePointParamsWp, and its field
            ' indexes are refreshed against the feature class before values are written.
            pApLayer = apLayers.GetApLayerByTagName("Point")
            pFLayer = pApLayer.pLayer
            pFClass = pFLayer.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFClass)
            Dim pApfield As ApField = pApLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim pSRPtClass As ISpatialReference = CType(pFClass, IGeoDataset).SpatialReference
            ' With no spatial reference on the point class, the map's reference is used for
            ' projecting points.
            If pSRPtClass Is Nothing Then pSRPtClass = m_map.SpatialReference
            Dim pPtProj As IPoint
            Dim sProjDataPath As String

            If m_bHasIndexedLayer Then
                Dim pApLayerCUPolygon As ApLayer = apLayers.GetApLayerByTagName("CUPolygon")
                pAPFClass = CType(pApLayerCUPolygon.pLayer, IFeatureLayer).FeatureClass
                pApLayerCUPolygon.Fields.UpdateFieldsIndex(pAPFClass)
                pApFieldHucCode = pApLayerCUPolygon.Fields.GetApFieldByTagName("NAME")
                pSRCUPolygon = CType(pAPFClass, IGeoDataset).SpatialReference
                bUseDifferentSR = False
                ' Points are reprojected only when the two references have different names;
                ' matching names are treated as the same system.
                If pSRPtClass IsNot Nothing And pSRCUPolygon IsNot Nothing Then
                    If pSRPtClass.Name <> pSRCUPolygon.Name Then bUseDifferentSR = True
                End If

                Dim sXmlFilePath As String
                Dim pNodeDataPath As XmlNode
                ' The data path for unit data is read from the GlobalPointDelineation function of
                ' the active dataset.
                sXmlFilePath = "FrameworkConfig" & "/" & ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml") & _
                    "/" & "ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/DataPath"

                pNodeDataPath = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(sXmlFilePath, Nothing)

                If pNodeDataPath IsNot Nothing Then
                    m_globaldatapath = pNodeDataPath.InnerText
                End If

                ' With no configured path the user picks a folder, and the choice is written into
                ' the in-memory XML node so the same session does not ask again.
                If m_globaldatapath = "" Then
                    Dim pFolderBrowser As New FolderBrowserDialog
                    pFolderBrowser.Description = "Select the data path to the preprocessed cataloging units"
                    pFolderBrowser.ShowNewFolderButton = False
                    pFolderBrowser.ShowDialog()
                    m_globaldatapath = pFolderBrowser.SelectedPath
                    pFolderBrowser.Dispose()
                    pFolderBrowser = Nothing

                    'Save the global data path
                    sXmlFilePath = "FrameworkConfig" & "/" & ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml") & _
                        "/" & "ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/DataPath"

                    pNodeDataPath = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(sXmlFilePath, Nothing)

                    If pNodeDataPath IsNot Nothing Then
                        pNodeDataPath.InnerText = m_globaldatapath
                    End If
                End If

                ' An empty path, for example after cancelling the folder dialog, ends the run
                ' before any edit starts.
                If m_globaldatapath = "" Then
                    Exit Try
                Else
                    ' Ensures a trailing backslash, so "D:\Units" becomes "D:\Units\" and
                    ' "D:\Units\" is kept, letting unit names be appended directly.
                    m_globaldatapath = IIf(Microsoft.VisualBasic.Right(m_globaldatapath, 1) = "\", m_globaldatapath, m_globaldatapath & "\")
                End If
            End If

            Dim pApfield3 As ApField
            ' Copies the resolved layer or table from apLayers into each field's own ApLayers by
            ' tag, so the operators see the layers the user chose; the layer wins when both exist.
            For Each pApfield3 In cApFields.Values
                If pApfield3.ApLayers IsNot Nothing Then
                    If pApfield3.ApLayers.Count > 0 Then
                        Dim pApLayers As ApLayers = pApfield3.ApLayers
                        Dim pApLayer3 As ApLayer
                        For Each pApLayer3 In pApLayers.Values
                            Dim pApLayer4 As ApLayer = apLayers.GetApLayerByTagName(pApLayer3.TagName)
                            If pApLayer4 IsNot Nothing Then
                                If pApLayer4.pLayer IsNot Nothing Then
                                    pApLayer3.pLayer = pApLayer4.pLayer
                                Else
                                    pApLayer3.pTable = pApLayer4.pTable
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            Dim dBasinParams2 As New dCollection
            Dim dCompMethod As dCollection
            Dim strCustOpName As String
            ' Creates one WshParam per field, binding it to the field name, its COMPMETHOD and a
            ' COM operator named by CUSTOPNAME; fields whose operator cannot be made are marked
            ' not required and skipped.
            For Each pApfield3 In cApFields.Values
                Dim pWshParam As New WshParam
                dCompMethod = pApfield3.GetAdditionalParams("", ";", "=", False)
                ' If the field has no additional params, sFunction keeps the value from the
                ' previous field.
                If dCompMethod IsNot Nothing Then
                    sFunction = dCompMethod.GetValueString("COMPMETHOD", "")
                End If
                pWshParam.init(pApfield3.Name, sFunction)
                strCustOpName = dCompMethod.GetValueString("CUSTOPNAME", "")
                If Trim(strCustOpName) = "" Then
                    pApfield3.Required = False
                    MsgBox("Custom operation CUSTOPNAME not defined in the XML for the parameter " & pApfield3.TagName & ". This parameter will not be computed.")
                Else
                    Dim pWspParamOp As WshpTools.IWSHParamOp
                    Try
                        ' CUSTOPNAME is a COM ProgID; if it fails and contains WSHPTOOLS9 in any
                        ' case, that part is replaced, so "WshpTools9.Slope" is retried as
                        ' "ESRI.PRIREFEN.WSHPTOOLS.SLOPE".
                        pWspParamOp = CreateObject(strCustOpName)
                    Catch ex As Exception
                        pWspParamOp = Nothing
                        If UCase(strCustOpName).Contains("WSHPTOOLS9") Then
                            Try
                                strCustOpName = Replace(UCase(strCustOpName), "WSHPTOOLS9", "ESRI.PRIREFEN.WSHPTOOLS")
                                pWspParamOp = TryToCreateObject(strCustOpName)
                            Catch ex2 As Exception
                                pWspParamOp = Nothing
                            End Try
                        End If
                    End Try
                    If pWspParamOp Is Nothing Then
                        pApfield3.Required = False
                        MsgBox("Custom operation " & strCustOpName & " used to compute parameter " & pApfield3.TagName & " not found. This parameter will not be computed.")
                    Else
                        pWshParam.pOperator = pWspParamOp
                        ' MAP, PROGMGR and CAPFIELDS are handed to every operator through the
                        ' shared supporting data.
                        dBasinParams.Add(m_map, "MAP")
                        dBasinParams.Add(ApConfigWork.apProgMgr, "PROGMGR")
                        dBasinParams.SetValue(cApFields, "CAPFIELDS")
                        ' Only successfully bound parameters are added, keyed by the WshParam's
                        ' sKeys; ExtParametersByPoint looks them up by field name.
                        dBasinParams2.Add(pWshParam, pWshParam.sKeys)
                    End If
                End If
            Next

            ' A non-empty return means the selection could not be read; otherwise the call
            ' supplies the cursor, selection set and no-selection flag used below.
            If ApHydro.ApConfig.GetSelectionFeatureLayer(pFLayer, pFCursor, number, pSelectionSet, bNoSelection) <> "" Then
                sError = "Could not get the selection set for " & pApLayer.Name & "."
                Exit Try
            End If

            ' With nothing selected the user may cancel, which returns an empty string so no
            ' message follows.
            If bNoSelection AndAlso MsgBox("There are no selected features in the layer " & pApLayer.Name & "." & vbCrLf & "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption) = MsgBoxResult.Cancel Then
                sError = ""
                Exit Try
            End If

            pIDWS = CType(pFClass, IDataset).Workspace
            Dim pfeature As IFeature
            ' All writes happen in an edit session on the point class's workspace, opened here and
            ' closed after the loop or in the Catch block.
            ApConfigWork.Editor.StartEditing(pIDWS)
            ApConfigWork.Editor.StartOperation()
            Dim m As Long = 0
            pfeature = pFCursor.NextFeature()
            While pfeature IsNot Nothing
                Dim bValidFeature As Boolean = False
                ' For index-driven runs each point is located in the CUPolygon layer, and the
                ' indexed layers are rebound to that unit's geodatabase before the parameters are
                ' computed.
                If m_bHasIndexedLayer Then
                    ' ShapeCopy is used so projecting below never alters the stored geometry; the
                    ' projected point is a new PointClass in the polygon's reference.
                    Dim pPtClass As IPoint = pfeature.ShapeCopy
                    If apLayersIndexed IsNot Nothing Then
                        If pAPFClass IsNot Nothing Then
                            pPtProj = Nothing
                            If bUseDifferentSR Then
                                pPtProj = New PointClass
                                pPtProj.PutCoords(pPtClass.X, pPtClass.Y)
                                CType(pPtProj, IGeometry).SpatialReference = pSRPtClass
                                CType(pPtProj, IGeometry).Project(pSRCUPolygon)
                            End If
                            If pPtProj Is Nothing Then pPtProj = pPtClass
                            ' getHucIndex returns the unit value from the NAME field at the
                            ' polygon containing the point, or "" when none is found.
                            sProjDataPath = ApConfigImpact.getHucIndex(pPtProj, pAPFClass, pApFieldHucCode.index)
                        End If
                        ' When the lookup is empty, spathCU keeps the previous feature's value, or
                        ' stays empty for the first feature.
                        If sProjDataPath <> "" Then
                            spathCU = m_globaldatapath & sProjDataPath
                        End If
                        ' With global path "D:\Units\" and unit "A01", this tries
                        ' "D:\Units\A01\A01.gdb" as a folder and otherwise "D:\Units\A01\A01.mdb".
                        Dim projhucGeogdb As String = spathCU & "\" & sProjDataPath & ".gdb"
                        If Not System.IO.Directory.Exists(projhucGeogdb) Then projhucGeogdb = spathCU & "\" & sProjDataPath & ".mdb"
                        If Not System.IO.File.Exists(projhucGeogdb) AndAlso Not System.IO.Directory.Exists(projhucGeogdb) Then
                            MsgBox("sDataPathLocalV = " & projhucGeogdb & " does not exist.")
                        End If
                        ' Points each indexed layer at the data in the located unit's geodatabase.
                        Call ApConfigImpact.SetpLayer4ApLayers(apLayersIndexed, m_map, spathCU, sDataPath2, projhucGeogdb, sDataPath3, Nothing, Nothing, Nothing, Nothing, Nothing)
                        'update the apLayer field of the basin fields
                        For Each pApfield3 In cApFields.Values
                            If pApfield3.ApLayers IsNot Nothing Then
                                If pApfield3.ApLayers.Count > 0 Then
                                    Dim pApLayers As ApLayers = pApfield3.ApLayers
                                    Dim pApLayer3 As ApLayer
                                    For Each pApLayer3 In pApLayers.Values
                                        ' Copies the freshly bound layers into the fields that use
                                        ' them, replacing the previous point's data sources.
                                        Dim pApLayer4 As ApLayer = apLayersIndexed.GetApLayerByTagName(pApLayer3.TagName)
                                        If pApLayer4 IsNot Nothing Then
                                            pApLayer3.pLayer = pApLayer4.pLayer
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If

                ' Each operator reads the current feature from the shared data under PFEATURE.
                dBasinParams.SetValue(pfeature, "PFEATURE")

                Dim sMsg As String
                ' ExtParametersByPoint clears and then evaluates every field; a False result stops
                ' the whole run with the feature's OID.
                sMsg = ExtParametersByPoint(ApConfigWork.apProgMgr, cApFields, strMsg, dBasinParams2, dBasinParams)
                If Not CBool(sMsg) Then
                    Throw New ApplicationException("Point parameters could not be computed for feature " & pfeature.OID & ".")
                End If

                ' Writes each computed value to the feature; field indexes found missing are
                ' looked up once by name and cached on the field.
                For Each pApfield In cApFields.Values
                    If pApfield.index < 0 Then
                        pApfield.index = pfeature.Fields.FindField(pApfield.Name)
                    End If
                    ' Only indexes above zero are written, so a missing field (-1) and the field
                    ' at index 0 are skipped.
                    If pApfield.index > 0 Then
                        bValidFeature = True
                        ' Empty results leave the stored attribute unchanged.
                        If Trim(pApfield.Value) = "" Then
                        Else
                            Dim sFormatString As String = ""
                            Dim dWSHParams As dCollection
                            Dim strValue As String
                            strValue = pApfield.Value
                            If IsNumeric(strValue) Then
                                dWSHParams = pApfield.GetAdditionalParams("", ";", "=", False)
                                If dWSHParams IsNot Nothing Then
                                    sFormatString = dWSHParams.GetValueString("FORMAT", "")
                                End If
                                ' Numeric values are formatted with the field's FORMAT param, so
                                ' "3.14159" with "0.00" becomes "3.14"; non-numeric text is
                                ' written as is.
                                If sFormatString <> "" Then
                                    strValue = Format(CDbl(strValue), sFormatString)
                                End If
                            End If
                            pfeature.Value(pApfield.index) = strValue
                        End If
                    End If
                Next
                ' A feature is stored only when at least one field was writable.
                If bValidFeature Then
                    pfeature.Store()
                    m = m + 1
                    ' Every 1000 stored features the edits are saved and a new session started;
                    ' 2500 features save at 1000 and 2000, and the last 500 at the end.
                    If m = 1000 Then
                        ApConfigWork.Editor.StopOperation("")
                        ApConfigWork.Editor.StopEditing(True)
                        ApConfigWork.Editor.StartEditing(pIDWS)
                        ApConfigWork.Editor.StartOperation()
                        m = 0
                        System.GC.Collect()
                        System.GC.WaitForPendingFinalizers()
                    End If
                End If
                pfeature = pFCursor.NextFeature()
            End While
            ApConfigWork.Editor.StopOperation("")
            ApConfigWork.Editor.StopEditing(True)

            ' Operators may leave a message under MSG in the shared data; it is shown once after
            ' all features.
            strMsg = dBasinParams.GetValueString("MSG", "")

            If strMsg <> "" Then
                MsgBox(strMsg)
            End If

            If pFCursor IsNot Nothing Then
                ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            ' When the user had a selection, it is restored on the point layer after processing.
            If Not bNoSelection Then
                ApHydro.ApConfig.ReAssignSelectionSet(m_map, pFLayer, pSelectionSet)
            End If

            m_activeView.Refresh()

            sError = "Characterize Impact Point successfully completed!"
        Catch ex As Exception
            ' An open session is stopped without saving, which discards only edits since the last
            ' 1000-feature save.
            If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)

            End If
            sError = ex.ToString
        Finally
            ' Release is guarded by Nothing checks, so objects already released in the Try block
            ' are not released twice.
            If pFCursor IsNot Nothing Then
                ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If pIDWS IsNot Nothing Then
                ReleaseComObject(pIDWS)
                pIDWS = Nothing
            End If
            If pFClass IsNot Nothing Then
                ReleaseComObject(pFClass)
                pFClass = Nothing
            End If
        End Try
        Return sError
    End Function
    ''' <summary>
    ''' CreateObject with an empty server name creates the object locally; any failure returns
    ''' Nothing instead of throwing.
    ''' </summary>
    Public Function TryToCreateObject(ByVal sOpName As String) As Object
        Try
            Return CreateObject(sOpName, "")
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Computes all parameter values for one feature: every field Value is reset to "", then each
    ''' field's WshParam, looked up by field name, is evaluated with the shared supporting data.
    ''' </summary>
    Public Function ExtParametersByPoint(ByVal pProgmgr As ApProgworkMgr, ByVal cApFields As ApFields, Optional ByVal strMsg As String = "", Optional ByVal dWshParams As dCollection = Nothing, Optional ByVal dSupportingData As dCollection = Nothing) As Boolean
        Dim pApField As ApField
        Try
            ' Clearing first makes fields without an operator, or whose operator sets nothing, end
            ' up empty, which the caller then skips when writing.
            For Each pApField In cApFields.Values
                pApField.Value = ""
            Next
            If dWshParams IsNot Nothing Then
                For Each pApField In cApFields.Values
                    Dim pWshParam As WshParam = dWshParams.GetValue(pApField.Name)
                    If Not pWshParam Is Nothing Then
                        ' Fields without a matching WshParam are left empty; Evaluate receives all
                        ' fields and the supporting data holding PFEATURE and MAP.
                        pWshParam.Evaluate(Nothing, cApFields, False, "", dSupportingData, Nothing, Nothing)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            ' Any exception from an operator becomes False, which makes the caller stop the whole
            ' run.
            Return False
        Finally

            pApField = Nothing

        End Try
    End Function

End Class
