' An ArcMap command that characterizes an impact watershed. On click, it reads the active
' ImpactAnalysis dataset from the framework XML config, along with that dataset's WshParams field
' list, and then calls a wrapper that sets up the input layers. The wrapper defines a
' GlobalWatershed polygon layer and a CUPolygon layer and has the framework resolve them through
' GetApLayersByCollection. It then passes the resolved layers to the worker. The worker looks up
' the GlobalPointDelineation DataPath for the same active node, runs
' ExtractParams.ComputeGlobalParameters and returns its text. m_activenode, m_paramApFields and
' m_map are set only in OnClick, so they must be filled before the wrapper or worker runs.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geometry
Imports System.Xml
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.AHMapExporter
Imports ESRI.PRIREFEN.ApUniqueIDMgr

<ComClass(ComputeWshdParameter.ClassId, ComputeWshdParameter.InterfaceId, ComputeWshdParameter.EventsId)>
Public Class ComputeWshdParameter

    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' Holds the parameter fields read from the WshParams ApFields node in OnClick. The wrapper
    ''' adds those flagged Required to the watershed layer, and the worker passes all of them on to
    ''' ComputeGlobalParameters.
    ''' </summary>
    Private m_paramApFields As ApFields
    ''' <summary>
    ''' TagName of the active ApFunctionDataset, read from the ActiveNode attribute. It is spliced
    ''' into the XPath queries in OnClick and ComputeWshdParamsWk, so both read from the same
    ''' dataset section.
    ''' </summary>
    Private m_activenode As String


#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register and unregister the command in the ArcMap Command category
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "Class Constants"

    ''' <summary>
    ''' Fixed GUIDs used by ComClass for the COM class, its interface and its events. Changing them
    ''' makes COM see a different component.
    ''' </summary>
    Public Const ClassId As String = "e2a086cf-a188-4fb6-860b-4281c00201dc"
    Public Const InterfaceId As String = "cd326517-40c5-4b0d-afda-e67f143c64d9"
    Public Const EventsId As String = "756552e7-e527-456c-9845-f4ffd2c23bb4"

#End Region

    'a reference to the application and current map document
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor

    Private m_utilsGen As New ApUtilsGen

    Private m_helpTopic As String

    Public Sub New()
        MyBase.New()

        Try
            m_caption = "Characterize Impact Watershed"
            m_category = "ImpactAnalysis"
            m_message = "Characterize Impact Watershed"
            m_toolTip = "Characterize Impact Watershed"
            m_name = "CharacterizeImpactWatershed"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, _
                "Warning")
        End Try

    End Sub

    ''' <summary>
    ''' Only an ArcMap hook is accepted. Any other hook returns early and leaves m_app, m_doc and
    ''' the help settings unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)

                'access the help file
                ApHydro.ApConfig.init(m_app, "ArcHydroTools.xml")
                m_helpFile = ApHydro.ApConfig.helpFileName

                m_helpTopic = "Characterize Impact Watershed"
                ' Falls back to the caption when the topic is empty, then converts it into the
                ' framework's help-topic form.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)

                m_helpID = 244

            Else
                Return
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, _
                "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try

            ' Without the framework's program manager there is no XML config or layer resolution,
            ' so the command stops here.
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            ' Tooltip is passed as the prompt title. If the document is not saved, the click ends
            ' without doing anything.
            If Not apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False) Then Return

            ' The document and focus map are re-read on each click, so the run uses whichever map
            ' has focus at that moment.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_mouseCursor = New MouseCursor


            Dim node As XmlNode = Nothing
            Dim xmlNodePath As String
            Dim xmlNodePath1 As String

            xmlNodePath = "FrameworkConfig/" & ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"

            ' The first query reads the ActiveNode attribute of ApFunctionDatasets, and the second
            ' query uses that value as the dataset TagName. For example, ActiveNode "X" selects
            ' ApFunctionDataset[@TagName='X']/ApFunction[@TagName='WshParams']/ApFields.
            node = apProgMgr.XMLMgr.GetNodeByName(xmlNodePath, Nothing)
            'get the activeNode
            '========================================================================
            m_activenode = apProgMgr.XMLMgr.GetAttributeValue(node, "ActiveNode", Nothing)


            xmlNodePath1 = "FrameworkConfig/" & ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='WshParams']/ApFields[@TagName='ApFields']"
            node = apProgMgr.XMLMgr.GetNodeByName(xmlNodePath1, Nothing)

            If Not node Is Nothing Then
                m_paramApFields = apProgMgr.GetApFields(node)
            Else
                MsgBox("WshParams node not defined under ApFunctions!")
                Exit Sub
            End If

            ' Passing 0 means not silent, so the wrapper shows the final result message.
            ComputeWshdParamsWp(0)


        Catch ex As Exception
            ' A message equal to "20000" under text comparison is not shown; every other exception
            ' message is.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        End Try
    End Sub
    ''' <summary>
    ''' A silent value of 0 shows the final message box, and any other value suppresses it. Errors
    ''' caught inside this method are still shown.
    ''' </summary>
    Private Sub ComputeWshdParamsWp(silent As Integer)

        Dim sErr As String

        Try

            'set the initial current layers to the curLayers or current layer in the document (ArcMap)
            Dim layers As New ApLayers

            'add persistent layers to layers
            Dim layer As ApLayer
            ' Defines the watershed polygon layer of simple features for the framework to resolve.
            ' HYDROID must exist, while the fields added below only need to be present.
            layer = layers.Create("GlobalWatershed", True, ApLayer.ApLayerType.ApLyrFeatCls, ApLayer.ApLayerCreation.ApLyrNone, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, True, "ImpactWatershed", "Impact Watershed", "Impact Watershed")

            'add ApFields to the layer
            Dim fields As ApFields
            fields = layer.Fields

            Dim cApField As ApField
            cApField = fields.Create("HYDROID", ApField.ApFieldMustExist.ApRequired)
            fields.Add(cApField, cApField.TagName)

            cApField = fields.Create("DRAINID", ApField.ApFieldMustExist.ApPresent)
            fields.Add(cApField, cApField.TagName)

            cApField = fields.Create("NAME", ApField.ApFieldMustExist.ApPresent)
            fields.Add(cApField, cApField.TagName)

            cApField = fields.Create("DESCRIPTION", ApField.ApFieldMustExist.ApPresent)
            fields.Add(cApField, cApField.TagName)

            cApField = fields.Create("GLOBALWSHD", ApField.ApFieldMustExist.ApPresent)
            fields.Add(cApField, cApField.TagName)

            cApField = fields.Create("RELATEDOIDS", ApField.ApFieldMustExist.ApPresent)
            fields.Add(cApField, cApField.TagName)

            'add layer to layers and create it later, after append to current DB
            layers.Add(layer, layer.TagName)

            'PolygonFeatEvent
            layer = layers.Create("CUPolygon", True)

            Dim cuFields As ApFields
            cuFields = layer.Fields

            cApField = cuFields.Create("NAME", ApField.ApFieldMustExist.ApPresent)
            cuFields.Add(cApField, cApField.TagName)
            layers.Add(layer, layer.TagName)

            ' Each configured parameter field is made nullable. Fields already flagged Required
            ' join the watershed layer's field list, and afterwards every parameter field is
            ' flagged Required before reaching the worker.
            For Each paramField As ApField In m_paramApFields.Values

                paramField.AllowNull = 1

                If paramField.Required Then
                    fields.Add(paramField, paramField.TagName)
                End If

                paramField.Required = True

            Next

            ' Settings for GetApLayersByCollection, each keyed by a resource string: the window
            ' caption, the help file path, the help topic, help context 1, the map name as group
            ' name, and the config node name as active node.
            Dim vCaption As New dCollection
            vCaption.Add(Caption, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apSwMdiCaption))
            vCaption.Add(ApHydro.ApConfig.AppPath() + ApHydro.ApConfig.helpFileName, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpFile))
            vCaption.Add(m_helpTopic, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpTopic))
            vCaption.Add(1, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpContext))
            vCaption.Add(m_map.Name, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apGroupName))
            vCaption.Add(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apActiveNode))
            ' The returned collection holds the resolved layers at index 0. When those layers are
            ' Nothing, index 1 holds an ApError.
            vCaption = apProgMgr.GetApLayersByCollection(layers, vCaption)

            If vCaption Is Nothing Then
                sErr = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(sErr)
            End If

            layers = vCaption.GetValue(0)

            ' Nothing means resolution did not finish. An error whose message is not "20000" is
            ' raised with its text; otherwise the method returns quietly.
            If layers Is Nothing Then
                Dim cError As ApError

                cError = vCaption.GetValue(1)

                If Not cError Is Nothing Then
                    sErr = "Problem with input themes.  Operation cancelled!"
                    If cError.Message <> CStr(20000) Then
                        sErr = cError.ToString & " " & sErr
                        Throw New ApplicationException(sErr)
                    End If
                End If
                Return
            ElseIf layers.Count = 0 Then
                sErr = "Problem with input layers,Operation cancelled!"
                Throw New ApplicationException(sErr)
            End If

            Dim ErrString As String
            ' The worker always returns non-empty text (a result, a success message or an error),
            ' so with silent = 0 a message box always appears.
            ErrString = ComputeWshdParamsWk(layers, Caption, m_paramApFields)
            If ErrString <> "" Then
                If silent = 0 Then MsgBox(ErrString, MsgBoxStyle.Information, Caption)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "ComputeWshdParameterWp")
        End Try

    End Sub
    ''' <summary>
    ''' Needs m_activenode and m_map already set by OnClick. Every outcome, including exceptions and
    ''' a missing DataPath node, comes back as a returned string instead of being thrown.
    ''' </summary>
    Public Function ComputeWshdParamsWk(apLayers As ApLayers, title As String, cApFields As ApFields) As String

        Try

            Dim xmlPath As String = "FrameworkConfig/" & ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']" & "/ApFunction[@TagName='GlobalPointDelineation']/DataPath"

            Dim node As XmlNode
            node = apProgMgr.XMLMgr.GetNodeByName(xmlPath, Nothing)
            ' When the DataPath node exists, its text replaces the query string in
            ' xmlPath.
            If node Is Nothing = False Then
                xmlPath = node.InnerText
            Else
                Return "DataPath node not defined under GlobalPointDelineation!"
            End If

            'Run the ap tool
            Dim obj As String
            Dim resultString As String
            Dim returnCode As Integer

            ' The DataPath text goes into two argument positions. Whether resultString comes back
            ' empty decides between returning it and returning the success message.
            returnCode = ExtractParams.ComputeGlobalParameters(apLayers, xmlPath, ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), m_caption, False, obj, resultString, cApFields, xmlPath, m_map, "", False, Nothing, Nothing, Nothing)

            'Results
            If resultString <> "" Then
                Return resultString
            Else
                Return "Characterize Impact Watershed successfully completed!"
            End If

        Catch ex As Exception
            ' ex.ToString includes the stack trace, and the wrapper shows this text in its message
            ' box.
            Return ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Always enabled; the framework and saved-document checks happen in OnClick instead.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get

            Return True
        End Get
    End Property

End Class
