' An ArcMap command that builds a schema node and link structure from polygon and junction
' features tied together by HYDROID, JUNCTIONID and NEXTDOWNID fields. OnClick makes sure the
' ArcHydroTools.xml configuration is loaded, then FindLayersR declares the two input layers and
' two output layers with their fields and lets ApConfig.FindApLayers resolve them. Its return code
' decides whether to stop quietly, show a message, or run ArcHydroOp.GenerateNodeLinkSchema under
' a cancellable progress dialog. After a successful run the produced SchemaLink and SchemaNode
' layers receive symbology. OnCreate enables the command only under ArcMap.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry



''' <summary>
''' The Guid attribute must equal ClassId, since registration derives the CLSID key from
''' registerType.GUID.
''' </summary>
<Guid("7f398446-f8e9-4de4-b6de-46a76f1385b7"), ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdNodeLinkSchemaGeneration")> _
Public Class CmdNodeLinkSchemaGeneration
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "7f398446-f8e9-4de4-b6de-46a76f1385b7"
    Public Const InterfaceId As String = "1a272ae2-a330-45f7-8216-354097f91e56"
    Public Const EventsId As String = "fc0f9304-9178-4610-8573-6b0600b0a548"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called when the assembly is registered for COM; ComVisible False hides this helper from COM
    ''' clients.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces produce literal braces around the GUID in the HKEY_CLASSES_ROOT\CLSID key
        ' given to MxCommands.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

#Region "Class Members"
    ''' <summary>
    ''' Hook kept from OnCreate for ApConfig.init; Nothing if OnCreate got no hook.
    ''' </summary>
    Private m_application As IApplication
#End Region

#Region "Class Constructor"
    Public Sub New()
        MyBase.New()
        Try

            m_category = "Arc Hydro Tools" 'localizable text
            ' The caption doubles as the title of every message box this command shows and
            ' prefixes the success message.
            m_caption = "Node/Link Schema Generation" 'non-localizable text 
            m_message = "Generate link-node structure based on JunctionID and NextDownID fields" 'localizable text
            m_toolTip = "Node/Link Schema Generation" 'localizable text
            m_name = Me.GetType.Name
            '(unique id, non-localizable e.g. "MyCategory_MyCommand")

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub
#End Region

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' A Nothing hook leaves both m_application and m_enabled as they were.
        If Not hook Is Nothing Then
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If m_enabled Then

                ' XMLLoaded prevents reading the shared configuration again when it is already
                ' loaded.
                If ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")

            End If

        End If

    End Sub


    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Try


            ' Repeated here because OnCreate may not have run init, for instance when the hook was
            ' not ArcMap.
            If ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            ' Logs only when bit value 2 of the debug level is set, e.g. level 3 logs and level 4
            ' does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApHydro.ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)


            End If

            Dim sMsg As String
            sMsg = ""
            ' Passed ByRef to FindLayersR, which fills it with the four declared layers and may
            ' replace it.
            Dim cApLayers As New ApLayers

            Dim iRes As Integer
            iRes = FindLayersR(cApLayers, sMsg)

            ' DoneBefore ends silently, Success runs the generation, and any other code, including
            ' 2 from FindLayersR's Catch, shows sMsg.
            Select Case iRes
                Case mdForm.DoneBefore
                    Exit Sub

                Case mdForm.Success
                    ' One cancel tracker feeds both the progress dialog and the operation so the
                    ' user can cancel the run.
                    Dim pTrkcan As ITrackCancel = New CancelTracker
                    Dim pProgDialog2 As IProgressDialog2 = New ProgressDialogFactory().Create(pTrkcan, 0)
                    pProgDialog2.Description = "Generating Node Link schema..."
                    pProgDialog2.Title = m_caption
                    pProgDialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral
                    pProgDialog2.CancelEnabled = True

                    Dim iret As Integer
                    Dim cApGPMessages As IGPMessages = Nothing
                    Dim sRunMsg As String

                    Try
                        ' The debug level is forwarded to the operation; no GP message object is
                        ' supplied, and run problems come back through sRunMsg.
                        iret = ArcHydroOp.GenerateNodeLinkSchema(cApLayers, ApConfigBasic.ProgDebugLevel, pTrkcan, cApGPMessages, sRunMsg)
                    Finally
                        pProgDialog2.HideDialog()
                    End Try
                    pTrkcan = Nothing

                    ' A non-empty run message wins and ends the click; iret 20000 with no message
                    ' ends silently; any other nonzero iret with an empty message, e.g. 5, falls
                    ' through to symbology and the success message.
                    If sRunMsg <> "" Then
                        MsgBox(sRunMsg, , m_caption)
                        Exit Sub
                    ElseIf iret <> 0 Then
                        If iret = 20000 Then
                            Exit Sub
                        End If
                    End If

                    ' These tag names match the output layers declared in FindLayersR, so the
                    ' lookups find the layers the operation produced.
                    Dim cApLayer As ApLayer = cApLayers.GetApLayerByTagName("SchemaLink")
                    Dim cApSchemaNodeLayer As ApLayer = cApLayers.GetApLayerByTagName("SchemaNode")

                    ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, cApLayer, False)
                    ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, cApSchemaNodeLayer, False)


                    MsgBox(m_caption & " successfully completed.", , m_caption)
                    Exit Sub
                Case Else
                    ' Shows the text FindApLayers or the Catch in FindLayersR placed in sMsg.
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
                    Exit Sub
            End Select

        Catch exp As Exception
            ' Any exception in the click, including from symbology, is shown with the command
            ' caption as title.
            MsgBox(exp.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Declares the layers the tool needs: SchemaPoly and SchemaJunction are looked up as existing
    ''' inputs whose listed fields must exist, while SchemaLink and SchemaNode are output model
    ''' classes whose fields are requested in add mode. It starts from mdForm.Success and otherwise
    ''' returns whatever FindApLayers gives, or 2 with a "FindLayers,-192" message if anything
    ''' throws.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer

        Dim iRes As Integer
        iRes = mdForm.Success
        Dim cApLayer As ApLayer
        Dim cApField As ApField
        Dim iUseCustForm As Integer = 0
        Try
            Dim cApProgWork As ApProgworkMgr
            cApProgWork = ApConfigWork.apProgMgr

            ' Because the parameter is ByRef, a collection created here is what the caller sees
            ' afterwards.
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            'default layer query sequence is name, alias, type

            'SchemaPoly Layer 
            cApLayer = cApLayers.Create("SchemaPoly", True)
            ' Only SchemaPoly is explicitly allowed to be left unset.
            cApLayer.AllowNull = True

            With cApLayer.Fields
                ' Polygons must already carry both HYDROID and JUNCTIONID for the link to
                ' junctions.
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.ehtFieldMustExist)
                .Add(cApField, cApField.TagName)

                cApField = .Create("JUNCTIONID", ApField.ApFieldMustExist.ehtFieldMustExist)
                .Add(cApField, cApField.TagName)
            End With

            cApLayers.Add(cApLayer, cApLayer.TagName)


            'SchemaJunction Layer
            cApLayer = cApLayers.Create("SchemaJunction", True)

            With cApLayer.Fields
                'HYDROID
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.ehtFieldMustExist)
                .Add(cApField, cApField.TagName)
                'NEXTDOWNID
                cApField = .Create("NEXTDOWNID", ApField.ApFieldMustExist.ehtFieldMustExist)
                .Add(cApField, cApField.TagName)
                'SCHEMAROLE
                cApField = .Create("SCHEMAROLE", ApField.ApFieldMustExist.ehtFieldAlways)
                .Add(cApField, cApField.TagName)
            End With


            cApLayers.Add(cApLayer, cApLayer.TagName)

            'Schema Link Layer
            cApLayer = cApLayers.Create("SchemaLink", False, ApLayer.ApLayerType.ehtNone, ApLayer.ApLayerCreation.ehtLayerMakeModelClass)

            ' SchemaLink is created as a model class rather than browsed from the map, with False
            ' as the second Create argument where the inputs pass True.
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.ehtFieldAdd)
                .Add(cApField, cApField.TagName)

                ' FROMNODEID and TONODEID give each link its endpoints, and LINKTYPE its kind, all
                ' in add mode.
                cApField = .Create("FROMNODEID", ApField.ApFieldMustExist.ehtFieldAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("TONODEID", ApField.ApFieldMustExist.ehtFieldAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("LINKTYPE", ApField.ApFieldMustExist.ehtFieldAdd)
                .Add(cApField, cApField.TagName)
            End With

            cApLayers.Add(cApLayer, cApLayer.TagName)

            'SchemaNode
            cApLayer = cApLayers.Create("SchemaNode", False, ApLayer.ApLayerType.ehtNone, ApLayer.ApLayerCreation.ehtLayerMakeModelClass)

            ' SchemaNode is likewise a created model class; FEATUREID and SRCTYPE record the
            ' source feature of each node.
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.ehtFieldAdd)
                .Add(cApField, cApField.TagName)

                cApField = .Create("FEATUREID", ApField.ApFieldMustExist.ehtFieldAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("SRCTYPE", ApField.ApFieldMustExist.ehtFieldAdd)
                .Add(cApField, cApField.TagName)
            End With

            cApLayers.Add(cApLayer, cApLayer.TagName)

            Dim sTitle As String = m_caption
            ' sTitle is overwritten at once, so the layer dialog title has no slash, while
            ' m_caption goes into the prompt argument.
            sTitle = "Node Link Schema Generation"
            Dim iUseDescName As Integer = 1
            Dim pApForm As ApForm = Nothing
            ' iUseCustForm is 0 here, so no user form is passed and iUseDescName stays 1.
            If iUseCustForm = 0 Then
                pApForm = Nothing
            Else
                pApForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' Resolves all declared layers against the configuration node for ArcHydroTools.xml,
            ' with the help file path built from the executable path; the returned code becomes
            ' iRes.
            iRes = ApHydro.ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, ApHydro.ApConfig.getExePath & ApConfigAHT.helpFileName, sTitle, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, pApForm, 1)

        Catch exp As Exception
            ' Code 2 reaches OnClick's Case Else, which shows this message.
            iRes = 2
            sMsg = "FindLayers,-192 " & exp.Message
        End Try
        Return iRes
    End Function


End Class
