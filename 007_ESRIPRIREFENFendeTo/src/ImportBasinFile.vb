' Adds a map command that reads a text basin file and writes its subbasin and reach parameters
' into the map's feature classes and into a set of model tables. OnClick checks that the document
' is saved and that the configuration loads. ImportHMSFileWp then sends the configured layers
' through the layer-selection dialog and passes the chosen layers to ImportHMSFileWk. That
' function asks for the file, opens the model tables and one edit operation, and reads the file
' block by block. Rows are found by HydroID through GetFeatureIDFromName and written through
' ImportValueToTable. The map and view fields set in OnClick are shared with the import, whose
' Finally refreshes the view.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' ComClass exposes the command to COM under the three identifier constants declared below, as
''' class, interface and events identifiers. Changing any of them gives the command a different COM
''' identity.
''' </summary>
<ComClass(ImportBasinFile.ClassId, ImportBasinFile.InterfaceId, ImportBasinFile.EventsId)> _
Public Class ImportBasinFile
    Inherits BaseCommand

    ''' <summary>
    ''' ClassId repeats the value in the Guid attribute above, so the two must stay equal.
    ''' </summary>
    Public Const ClassId As String = "5AD9919B-ED84-42D5-A02F-3D5D40ABC038"
    ''' <summary>
    ''' Interface and events identifiers for the COM wrapper that ComClass builds. Like ClassId,
    ''' they are fixed strings that define the command's COM identity.
    ''' </summary>
    Public Const InterfaceId As String = "9162AB3A-31BA-46FE-9ECF-3962E1737642"
    Public Const EventsId As String = "D72F2A60-9CD5-41DB-90D1-B93B054AB387"

    ''' <summary>
    ''' Host application cast from the OnCreate hook. The document, map and view are read through it
    ''' on every click, not cached at creation, so the import always targets the document that is
    ''' open when the command runs.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' m_doc, m_map and m_activeview are filled at the start of each OnClick. ImportHMSFileWp reads
    ''' m_map.Name, and ImportHMSFileWk calls m_activeview.Refresh in its Finally, so both depend on
    ''' OnClick having set these fields first.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions

    ''' <summary>
    ''' Set in OnCreate. ImportHMSFileWp uses it in two places: as the configuration-name entry
    ''' passed to the dialog, and, with spaces turned into underscores, as the anchor at the end of
    ''' the help page path.
    ''' </summary>
    Private m_helpTopic As String
    ''' <summary>
    ''' Shared helper instance that ImportHMSFileWk uses to open each model table by name from the
    ''' subbasin workspace and to make the Try2RegisterAsVersioned call before editing.
    ''' </summary>
    Private m_utilsGen As New ApUtilsGen

    ''' <summary>
    ''' The constructor only runs the base constructor. Every command property is filled in
    ''' OnCreate, which the command framework calls with the host's hook object.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub
    ''' <summary>
    ''' The hook is cast straight to IApplication. CType throws if the host passes anything else, so
    ''' creation fails instead of leaving m_app set to Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)

        ' No bitmap is assigned, so the command carries no icon image of its own.
        m_bitmap = Nothing

        m_category = HMSConfig.ToolsCategory
        m_caption = "Import"
        m_message = "Import HMS File"
        ' The command name joins category and caption with an underscore, so it always ends in
        ' "_Import".
        m_name = m_category & "_" & m_caption   'unique Command name

        m_toolTip = m_caption
        ' Configuration is loaded at creation so the help file name is known. OnClick loads it
        ' again before each import.
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        ' The help file name comes from the configuration loaded on the line above. The initConfig
        ' call therefore has to run before this read.
        m_helpFile = ApConfig.helpFileName

        ' Looks up a topic for ImportBasinFile under the HMS configuration node. If the lookup
        ' returns an empty string, the next line falls back to the caption.
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam( _
                      HMSConfig.HMSConfigNodeName, _
                      "ImportBasinFile", _
                      ApConfig.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.aApConfigName), "", "")
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        ' The topic that ImportHMSFileWp actually uses is this fixed text, whatever the two lines
        ' above produced. After Trim and space replacement, its help anchor comes out as
        ' HMS_Project_Setup.
        m_helpTopic = "HMS Project Setup"

    End Sub

    ''' <summary>
    ''' Guards run in order: the document must be saved and the configuration must load before the
    ''' import starts.
    ''' </summary>
    Public Overrides Sub OnClick()
        ' Any exception raised before or inside ImportHMSFileWp that is not caught there ends up
        ' in the catch below.
        Try
            ' The document, focus map and view are read again on every click, so a map switched or
            ' opened after creation is the one that gets imported into.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            ' The focus map is stored as the active view. The assignment relies on the map object
            ' also implementing IActiveView and throws otherwise, which the catch below then
            ' reports.
            m_activeview = m_map
            m_mousecursor = New MouseCursor

            ' The cursor is changed before the checks and the import begin. The value is passed as
            ' given.
            m_mousecursor.SetCursor(2)

            Dim msg As String = ""
            ' The saved-document check comes first. When it fails, the user sees the message below
            ' and no configuration load or import is attempted.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                msg = "Please add data with appropriate projection to the map, " & _
                "save and try again!"
                MsgBox(msg, MsgBoxStyle.Information, m_caption)
                Return
            End If
            ' initConfig returns False when the configuration cannot be loaded. It is called again
            ' on every click even though OnCreate already loaded it, so each import runs on a
            ' configuration loaded at click time.
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                msg = "Could not load GeoHMS configuration. Please check the " & _
                "installation and try again!"
                MsgBox(msg, MsgBoxStyle.Information, m_caption)
                Return
            End If
            ' Passing 0 means the result text from ImportHMSFileWk is shown, whether that is the
            ' success message, the does-not-exist message or an exception text.
            ImportHMSFileWp(0)

        Catch ex As Exception
            ' An exception whose message is exactly "20000" is treated as a quiet cancel and shows
            ' nothing.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                ' Any other exception text is shown in an information box titled with the command
                ' caption "Import".
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' silent = 0 shows the import result. Other values show only errors, through the catch.
    ''' </summary>
    Private Sub ImportHMSFileWp(ByVal silent As Integer)

        Dim apErr As ApError
        Dim pField As ApField
        Dim clsOut, clsWk As ApLayers
        Dim clsInAll As ApLayers
        Dim pApLayer As ApLayer
        Dim colIn As dCollection
        Dim retCol As dCollection
        Dim sErr As String
        ' Configuration node for the layer list. The Finally only drops this local reference.
        Dim xnWk As Xml.XmlNode
        Dim retStr As String

        Try

            ' The layer list comes from the PrepareDataForModelExport configuration entry. Without
            ' it the import stops with an error.
            xnWk = ApConfig.apProgMgr.GetFunctionParamNode( _
                HMSConfig.HMSConfigNodeName, _
                "PrepareDataForModelExport", _
                "ApLayers[@TagName='ApLayers']", "", "")

            ' clsInAll gathers the layers handed to the dialog. It starts empty on every call, so
            ' layers from an earlier click never carry over.
            clsInAll = New ApLayers
            If Not xnWk Is Nothing Then
                ' The node's layer definitions become an ApLayers set keyed by each entry's
                ' TagName attribute. The "River" and "Subbasin" tags that ImportHMSFileWk looks up
                ' later must be among these entries.
                clsWk = ApConfig.apProgMgr.GetApLayers(xnWk, "TagName")

                ' get user input
                colIn = New dCollection
                ' colIn carries the dialog settings, each stored under a key read from the
                ' resource strings: command caption, help path, topic name, debug level, current
                ' map name and the XML section name.
                colIn.Add(Me.m_caption, _
                          ApConfig.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.aCommandName))
                ' The help path joins the application path, the help file name, a fixed page and
                ' an anchor. With the topic "HMS Project Setup", Trim and Replace give the anchor
                ' "#HMS_Project_Setup".
                colIn.Add(ApConfig.AppPath & ApConfig.helpFileName & _
                          "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & _
                          Replace(Trim(Me.m_helpTopic), " ", "_"), _
                          ApConfig.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.aApConfigHelpFile))
                colIn.Add(Me.m_helpTopic, _
                          ApConfig.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.aApConfigName))
                colIn.Add(ApConfig.ProgDebugLevel, _
                          ApConfig.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.aDebugLevelID))
                ' The focus map's name, read in OnClick, is passed so the dialog works against the
                ' same map the import later refreshes.
                colIn.Add(m_map.Name, _
                          ApConfig.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.aApMapDocMapNameID))
                colIn.Add(HMSConfig.HMSConfigNodeName, _
                          ApConfig.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.aXMLTag))

                ' show dialog and select tagged features to process
                For Each pApLayer In clsWk.Values
                    ' Every configured layer is marked as input and every field as required, so
                    ' the dialog asks for all of them before the import.
                    pApLayer.ForInput = True
                    For Each pField In pApLayer.Fields.Values
                        pField.Required = True
                    Next pField
                    ' Each layer is added under its tag name. The same tags identify the layers in
                    ' the dialog result that ImportHMSFileWk searches with GetApLayerByTagName.
                    clsInAll.Add(pApLayer, pApLayer.TagName)
                Next pApLayer

                ' Check for formatting and consitency problems and get user input to resolve
                'apLayersOut, apLayersFormatted, apLayerInfo(seed/dataset), dCollectionOut
                retCol = ApConfig.apProgMgr.GetApLayersByCollection(clsInAll, colIn)
                ' The result collection is read by ApResultID keys. ap_layers holds the layers the
                ' user confirmed, and ap_error holds the error when the dialog produced none.
                clsOut = CType(retCol.GetValue(ApConfigBasic.ApResultID.ap_layers), ApLayers)
                ' When no layers come back and no error either, the method ends without any
                ' message.
                If clsOut Is Nothing Then
                    apErr = CType(retCol.GetValue(ApConfigBasic.ApResultID.ap_error), ApError)
                    If Not apErr Is Nothing Then
                        sErr = "Problem with input themes.  Operation cancelled!"
                        ' The "20000" message from the layer dialog means a cancel and ends
                        ' quietly. Any other error is prefixed to the message and thrown to the
                        ' catch below.
                        If apErr.Message <> CStr(20000) Then
                            ' The error's own text is put in front, for example "<error text>
                            ' Problem with input themes.  Operation cancelled!", before the whole
                            ' message is thrown.
                            sErr = apErr.ToString & " " & sErr
                            Dim appEr As New System.ApplicationException(sErr)
                            ' Thrown to this method's own catch, which shows it in a message box
                            ' titled ImportHMSFileWp. OnClick's catch does not receive it.
                            Throw appEr
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    ' An empty layer set is an error rather than a cancel.
                    If clsOut.Count = 0 Then
                        sErr = "Problem with input layers,Operation cancelled!"
                        Dim appEr As New System.ApplicationException(sErr)
                        Throw appEr
                    Else
                        ' Get On With It!
                        retStr = ImportHMSFileWk(clsOut, m_caption)
                        ' An empty result, from a cancelled file dialog, shows nothing.
                        If silent = 0 AndAlso Not retStr = "" Then
                            MsgBox(retStr, MsgBoxStyle.Information, m_caption)
                        End If
                    End If
                End If
            Else
                ' Reached when GetFunctionParamNode finds no ApLayers entry under
                ' PrepareDataForModelExport. At this point no dialog has been shown and no data
                ' has been touched.
                sErr = "Model export data preparation definition is not defined in the XML."
                Dim appEr As New System.ApplicationException(sErr)
                Throw appEr
            End If
        Catch ex As Exception
            ' Because this catch shows every exception itself, whatever the silent setting, errors
            ' raised in this method never reach OnClick's "20000" test. A dialog cancel is
            ' filtered earlier by the apErr.Message check.
            MsgBox(ex.Message, MsgBoxStyle.Information, "ImportHMSFileWp")
        Finally
            ' Clearing the node only drops the local reference. No other cleanup is needed here
            ' because no edit session is opened in this method.
            If Not xnWk Is Nothing Then
                xnWk = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Runs the file import for layers already chosen in the dialog. It returns the text the caller
    ''' shows: "" after a cancelled file dialog, the does-not-exist message, the success message, or
    ''' the full exception text. It reads m_activeview, so OnClick must have run first.
    ''' </summary>
    Public Function ImportHMSFileWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim apLayerRiver As ApLayer
        Dim apLayerSubbasin As ApLayer
        Dim pWS As IWorkspace
        Dim pDS As IDataset
        Dim pFCRiver As IFeatureClass
        Dim pFC As IFeatureClass
        Dim pTbl As ITable
        Dim outString As String
        ' Reader for the basin file. It stays Nothing until the file is opened, which is what the
        ' Finally tests before closing it.
        Dim sin As StreamReader
        ' Set to True only after both StartEditing and StartOperation have returned. The catch
        ' therefore stops the operation and editing only when this call actually started them.
        Dim editStarted As Boolean = False

        Dim pFLyRiver As IFeatureLayer
        Dim pFLy As IFeatureLayer
        Dim formNSS As frmSelectFileLocation

        Try


            '* Choose the basin file to read for basin data
            If HMSSelectFileForms.SelectFileLocation IsNot Nothing Then
                HMSSelectFileForms.SelectFileLocation.Close()
            End If
            formNSS = New frmSelectFileLocation
            formNSS.lblLocation.Text = "Please select the basin file for import"
            ' The filter and title limit the dialog to .basin files. The chosen path comes back
            ' through the form's txtLocation text box.
            formNSS.fileDlg.Filter = "Basin files (*.basin)|*.basin"
            formNSS.fileDlg.Title = "Please select the basin file for import"
            HMSSelectFileForms.SelectFileLocation = formNSS
            ' ShowDialog blocks until the form closes. The state the form leaves in the shared
            ' slot then decides whether the import goes on.
            HMSSelectFileForms.SelectFileLocation.ShowDialog()
            ' A Nothing form after ShowDialog means no file was chosen. The empty return makes the
            ' caller show no message.
            If HMSSelectFileForms.SelectFileLocation Is Nothing Then
                Return ""
            End If
            ' The path is read from the text box exactly as the form left it, with no trimming.
            Dim nssPath As String = HMSSelectFileForms.SelectFileLocation.txtLocation.Text
            ' A missing file is reported as the result text before any table is opened or editing
            ' starts.
            If Not System.IO.File.Exists(nssPath) Then
                ' Returned before any layer is read or table opened. The caller shows this
                ' non-empty text like any other result.
                Return nssPath + " does not exist."
            End If

            ' Requires layers tagged "River" and "Subbasin" in the dialog result. Each layer's
            ' field index is refreshed against its feature class before the HYDROID and NAME
            ' fields are looked up by tag.
            apLayerRiver = apLayers.GetApLayerByTagName("River")
            ' The layer's pLayer is cast to IFeatureLayer. A layer that is not a feature layer
            ' makes CType throw, and the catch returns the exception text before any editing has
            ' started.
            pFLyRiver = CType(apLayerRiver.pLayer, IFeatureLayer)
            pFCRiver = pFLyRiver.FeatureClass
            ' The field index is refreshed against the real feature class before any field name is
            ' taken, so the tagged fields name columns that exist in this class.
            apLayerRiver.Fields.UpdateFieldsIndex(pFCRiver)
            ' The Name of the HYDROID-tagged field is the column copied into each reach ID. The
            ' NAME-tagged field is the column compared against reach names read from the file.
            Dim apfieldHYDROID As ApField = apLayerRiver.Fields.GetApFieldByTagName("HYDROID")
            Dim apfieldRiverName As ApField = apLayerRiver.Fields.GetApFieldByTagName("NAME")

            apLayerSubbasin = apLayers.GetApLayerByTagName("Subbasin")
            pFLy = CType(apLayerSubbasin.pLayer, IFeatureLayer)
            pFC = pFLy.FeatureClass
            apLayerSubbasin.Fields.UpdateFieldsIndex(pFC)
            ' The same two tags are resolved for the subbasin class. Its NAME column also serves
            ' as the key for every feature-class write, which pass the subbasin name rather than
            ' the ID.
            Dim apfieldsubbasinHYDROID As ApField = apLayerSubbasin.Fields.GetApFieldByTagName("HYDROID")
            Dim apfieldsubbasinName As ApField = apLayerSubbasin.Fields.GetApFieldByTagName("NAME")

            ' The subbasin class's workspace serves three roles: it is the source of every model
            ' table, the target of the edit session, and its dataset is the one passed to the
            ' versioning call.
            pDS = CType(pFC, IDataset)
            pWS = pDS.Workspace

            ' Every model table is opened from the workspace that holds the subbasin feature
            ' class.
            Dim tableLossRate_DeficitConstant As ITable = m_utilsGen.OpenTable(pWS, "LossRate_DeficitConstant", "")
            Dim tableLossRate_SCS As ITable = m_utilsGen.OpenTable(pWS, "LossRate_SCS", "")
            Dim tableLossRate_G_and_A As ITable = m_utilsGen.OpenTable(pWS, "LossRate_GreenAndAmpt", "")
            Dim tableLossRate_IC As ITable = m_utilsGen.OpenTable(pWS, "LossRate_InitialConstant", "")
            Dim tableLossRate_SMA As ITable = m_utilsGen.OpenTable(pWS, "LossRate_SMA", "")
            Dim tableLossRate_GSMA As ITable = m_utilsGen.OpenTable(pWS, "LossRate_GriddedSMA", "")
            Dim tableLossRate_GSCS As ITable = m_utilsGen.OpenTable(pWS, "LossRate_GriddedSCS", "")
            Dim tableLossRate_EXP As ITable = m_utilsGen.OpenTable(pWS, "LossRate_Exponential", "")
            ' Held in pTbl rather than a named local. Only the GDficitConstant branch writes to
            ' it.
            pTbl = m_utilsGen.OpenTable(pWS, "LossRate_GriddedDeficitConstant", "")
            Dim tablTransf_Clark As ITable = m_utilsGen.OpenTable(pWS, "Transform_Clark", "")
            Dim tablTransf_ModClark As ITable = m_utilsGen.OpenTable(pWS, "Transform_ModClark", "")
            Dim tablTransf_SCS As ITable = m_utilsGen.OpenTable(pWS, "Transform_SCS", "")
            Dim tablTransf_Snyder As ITable = m_utilsGen.OpenTable(pWS, "Transform_Snyder", "")
            Dim tablTransf_SGraph As ITable = m_utilsGen.OpenTable(pWS, "Transform_UserSpecSGraph", "")
            Dim tablTransf_UserSpecUHGraph As ITable = m_utilsGen.OpenTable(pWS, "Transform_UserSpecUHGraph", "")
            ' Besides the kinematic wave transform values, this table also receives a CMMethod
            ' value at the end of every subbasin block that has a known ID.
            Dim tablTransf_KinematicWave As ITable = m_utilsGen.OpenTable(pWS, "Transform_KinematicWave", "")
            Dim tablBaseflow_Reces As ITable = m_utilsGen.OpenTable(pWS, "Baseflow_Recession", "")
            Dim tablBaseflow_MC As ITable = m_utilsGen.OpenTable(pWS, "Baseflow_MonthlyConstant", "")
            Dim tablBaseflow_LR As ITable = m_utilsGen.OpenTable(pWS, "Baseflow_LinearReservoir", "")
            Dim tableBaseflow_BR As ITable = m_utilsGen.OpenTable(pWS, "Baseflow_BoundedRecession", "")
            ' The routing tables are keyed by the reach HydroID taken from the river feature
            ' class, not by the subbasin ID.
            Dim tablRouteLag As ITable = m_utilsGen.OpenTable(pWS, "Route_Lag", "")
            Dim tablRouteMC As ITable = m_utilsGen.OpenTable(pWS, "Route_MuskingumCunge", "")
            Dim tablRouteKin As ITable = m_utilsGen.OpenTable(pWS, "Route_KinematicWave", "")
            Dim tablRouteMusk As ITable = m_utilsGen.OpenTable(pWS, "Route_Muskingum", "")
            Dim tablRouteStrStg As ITable = m_utilsGen.OpenTable(pWS, "Route_StraddleStagger", "")
            Dim tablRouteModPls As ITable = m_utilsGen.OpenTable(pWS, "Route_ModifiedPuls", "")

            ' Runs on the subbasin dataset before the edit session starts.
            m_utilsGen.Try2RegisterAsVersioned(pDS, True) 'making sure that if data is data-enabled, it is VERSIONED.

            '***************************************************************
            '  Start editing
            '***************************************************************
            ApConfigWork.Editor.StartEditing(pWS)
            ' All writes from the whole file form a single operation, which is stopped under the
            ' name "Import Basin" once the file has been read.
            ApConfigWork.Editor.StartOperation()
            editStarted = True

            ' Once opened, the reader is closed in the Finally block on every exit.
            sin = System.IO.File.OpenText(nssPath)
            ' The first line is read before the loop. Every later read happens either inside a
            ' block loop or at the bottom of the outer loop.
            Dim input As String = sin.ReadLine()
            ' The outer loop ends when ReadLine returns Nothing at end of file. A block that
            ' reaches end of file leaves input as Nothing, and the next ReadLine returns Nothing
            ' again.
            While Not input Is Nothing
                ' The outer tests use Trim(), which removes all leading and trailing whitespace,
                ' so an indented header line still starts with "Subbasin" or "Reach".
                Dim extraString As String = input.Trim()
                ' The header line itself is also the first line handled by the inner loop, where
                ' it matches no parameter keyword.
                If extraString.StartsWith("Subbasin") Then
                    ' The name is the text between the first and second colon, trimmed, so
                    ' "Subbasin: W120" gives "W120". A header without a colon throws, and the
                    ' exception ends the whole import at the outer catch.
                    Dim currentSubbasinName As String = extraString.Split(CChar(":"))(1).Trim()
                    ' Declared Long so it can be passed ByRef to GetFeatureIDFromName. 0 stands
                    ' for "not found" because the lookup only changes it when a row matches.
                    Dim currentSubbasinID As Long = 0
                    ' If no feature has this name, or the lookup fails, the ID stays 0 and the
                    ' block is skipped. The returned error text is not checked.
                    GetFeatureIDFromName(pFC, apfieldsubbasinName.Name, currentSubbasinName, apfieldsubbasinHYDROID.Name, currentSubbasinID)
                    ' When the ID stays 0, the block's parameter lines are not taken here. The
                    ' outer loop then reads them one by one, and its tests act only on lines
                    ' starting with Subbasin or Reach.
                    If currentSubbasinID <> 0 Then
                        Dim found As Boolean = False
                        ' Only assigned when the line holds a colon. On a line without one it
                        ' keeps the value from the previous line.
                        Dim actualValue As String
                        ' Reset to False for each subbasin block. Only a "Yes" answer on the
                        ' Muskingum-Cunge line sets it, and it decides which CMMethod value is
                        ' written after the block.
                        Dim routeWithMC As Boolean = False
                        ' True only for the header pass, so the reset further down runs exactly
                        ' once per block.
                        Dim firstLine As Boolean = True
                        ' Reads lines until one starting with "End" or the end of the file. A
                        ' parameter is recognized only by the keyword at the start of the trimmed
                        ' line, and is written only if a method flag was set by an earlier line.
                        ' The method line must therefore come before its parameters.
                        While Not found
                            ' Example: "Curve Number: 75" splits into two parts, upper bound 1,
                            ' giving "75". A value that itself holds a colon keeps only the text
                            ' up to the second colon, so "Time: 12:30" gives "12".
                            If extraString.Split(CChar(":")).GetUpperBound(0) > 0 Then
                                actualValue = extraString.Split(CChar(":"))(1).Trim()
                            End If

                            ' The area goes only into the Area_HMS column of the subbasin feature
                            ' class. No model table receives it, so "Area: 12.5" updates only the
                            ' feature named in the header.
                            If extraString.StartsWith("Area") Then
                                ' Feature-class writes pass createNew False. They only update an
                                ' existing subbasin feature matched by name and never create one.
                                ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "Area_HMS", actualValue, False)
                            End If
                            '* Loss Methods
                            Dim DeficitConstant As Boolean
                            Dim SCS As Boolean
                            Dim GandA As Boolean
                            Dim InitialConstant As Boolean
                            Dim SMA As Boolean
                            Dim GSMA As Boolean
                            Dim GSCS As Boolean
                            Dim EXP As Boolean
                            Dim GDficitConstant As Boolean
                            ' The full method text is stored in LossMet before the flag tests.
                            ' Example: "LossRate: Gridded SCS" stores that text and sets only
                            ' GSCS, because the SCS test excludes the gridded ending.
                            If extraString.StartsWith("LossRate") Then
                                ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "LossMet", actualValue, False)

                                If actualValue.EndsWith("Deficit Constant") AndAlso Not actualValue.EndsWith("Gridded Deficit Constant") Then DeficitConstant = True
                                If actualValue.EndsWith("SCS") AndAlso Not actualValue.EndsWith("Gridded SCS") Then SCS = True
                                If actualValue.EndsWith("Green and Ampt") Then GandA = True
                                If actualValue.EndsWith("Initial+Constant") Then InitialConstant = True
                                If actualValue.EndsWith("Soil Moisture Account") AndAlso Not actualValue.EndsWith("Gridded Soil Moisture Account") Then SMA = True
                                If actualValue.EndsWith("Gridded Soil Moisture Account") Then GSMA = True
                                If actualValue.EndsWith("Gridded SCS") Then GSCS = True
                                If actualValue.EndsWith("Exponential") Then EXP = True
                                If actualValue.EndsWith("Gridded Deficit Constant") Then GDficitConstant = True
                            End If
                            '* Transforms
                            Dim Clark As Boolean
                            Dim Modified_Clark As Boolean
                            Dim SCSunitHydro As Boolean
                            Dim Snyder As Boolean
                            Dim UserSpecSGraph As Boolean
                            Dim UserUH As Boolean
                            Dim KinematicWave As Boolean
                            ' The transform text is stored in TransMet. "Modified Clark" sets only
                            ' Modified_Clark because the Clark test excludes it, and any value
                            ' ending in "SCS" sets SCSunitHydro.
                            If extraString.StartsWith("Transform") Then
                                ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "TransMet", actualValue, False)
                                If actualValue.EndsWith("Clark") AndAlso Not actualValue.EndsWith("Modified Clark") Then Clark = True
                                If actualValue.EndsWith("Modified Clark") Then Modified_Clark = True
                                If actualValue.EndsWith("SCS") Then SCSunitHydro = True
                                If actualValue.EndsWith("Snyder") Then Snyder = True
                                If actualValue.EndsWith("User-Specified S-Graph") Then UserSpecSGraph = True
                                If actualValue.EndsWith("User-Specified UH") Then UserUH = True
                                If actualValue.EndsWith("Kinematic Wave") Then KinematicWave = True
                            End If
                            '* Baseflows
                            Dim recession As Boolean
                            Dim monthlyConstant As Boolean
                            Dim linearReservoir As Boolean
                            Dim boundedRecession As Boolean
                            ' The baseflow text is stored in BaseMet. "Bounded Recession" sets
                            ' only boundedRecession, and a value ending in "SMA Groundwater" sets
                            ' the linearReservoir flag.
                            If extraString.StartsWith("Baseflow") Then
                                ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "BaseMet", actualValue, False)
                                If actualValue.EndsWith("Recession") AndAlso Not actualValue.EndsWith("Bounded Recession") Then recession = True
                                If actualValue.EndsWith("Monthly Constant") Then monthlyConstant = True
                                If actualValue.EndsWith("SMA Groundwater") Then linearReservoir = True
                                If actualValue.EndsWith("Bounded Recession") Then boundedRecession = True
                            End If

                            '* load specifics - SCS
                            If SCS Then
                                If extraString.StartsWith("Percent Impervious Area") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "PctImp", actualValue, False)
                                    ' Model-table writes pass createNew True. A row keyed by
                                    ' FeatureID = HydroID is created the first time a parameter
                                    ' for this subbasin arrives, and later lines update it.
                                    ImportValueToTable(tableLossRate_SCS, "FeatureID", currentSubbasinID, "PctImp", actualValue, True)
                                End If
                                ' Initial Abstraction goes to the InitAbst column in both the
                                ' subbasin feature class and the LossRate_SCS row.
                                If extraString.StartsWith("Initial Abstraction") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "InitAbst", actualValue, False)
                                    ImportValueToTable(tableLossRate_SCS, "FeatureID", currentSubbasinID, "InitAbst", actualValue, True)
                                End If
                                ' Example: "Curve Number: 75" writes 75 to BasinCN on the subbasin
                                ' feature and to the LossRate_SCS row keyed by its HydroID.
                                If extraString.StartsWith("Curve Number") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "BasinCN", actualValue, False)
                                    ImportValueToTable(tableLossRate_SCS, "FeatureID", currentSubbasinID, "BasinCN", actualValue, True)
                                End If
                            End If
                            '* load specifics - Green & Ampt
                            If GandA Then
                                If extraString.StartsWith("Percent Impervious Area") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "PctImp", actualValue, False)
                                    ImportValueToTable(tableLossRate_G_and_A, "FeatureID", currentSubbasinID, "PctImp", actualValue, True)
                                End If
                                ' The same value goes to two different column names: InitLoss on
                                ' the feature class and ILoss in LossRate_GreenAndAmpt.
                                If extraString.StartsWith("Initial Loss") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "InitLoss", actualValue, False)
                                    ImportValueToTable(tableLossRate_G_and_A, "FeatureID", currentSubbasinID, "ILoss", actualValue, True)
                                End If
                                ' Moisture Deficit, Wetting Front Suction and Hydraulic
                                ' Conductivity are written only to the Green and Ampt model table,
                                ' not to the feature class.
                                If extraString.StartsWith("Moisture Deficit") Then
                                    ImportValueToTable(tableLossRate_G_and_A, "FeatureID", currentSubbasinID, "WetDeficit", actualValue, True)
                                End If
                                If extraString.StartsWith("Wetting Front Suction") Then
                                    ImportValueToTable(tableLossRate_G_and_A, "FeatureID", currentSubbasinID, "WFSuction", actualValue, True)
                                End If
                                If extraString.StartsWith("Hydraulic Conductivity") Then
                                    ImportValueToTable(tableLossRate_G_and_A, "FeatureID", currentSubbasinID, "HyConduct", actualValue, True)
                                End If
                            End If
                            '* load specifics - Inital and Constant
                            If InitialConstant Then
                                ' The initial-and-constant method copies impervious area, initial
                                ' loss and constant loss rate to the feature class too, with
                                ' initial loss again stored as ILoss in the model table.
                                If extraString.StartsWith("Percent Impervious Area") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "PctImp", actualValue, False)
                                    ImportValueToTable(tableLossRate_IC, "FeatureID", currentSubbasinID, "PctImp", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Loss") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "InitLoss", actualValue, False)
                                    ImportValueToTable(tableLossRate_IC, "FeatureID", currentSubbasinID, "ILoss", actualValue, True)
                                End If
                                If extraString.StartsWith("Constant Loss Rate") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "ConstLoss", actualValue, False)
                                    ImportValueToTable(tableLossRate_IC, "FeatureID", currentSubbasinID, "ConstLoss", actualValue, True)
                                End If
                            End If
                            '* load specifics --  Deficit & Constant
                            Dim rateCount As Integer
                            ' Initial Deficit goes only to the model table, while Maximum Deficit
                            ' and Constant Loss Rate are also copied to the subbasin feature
                            ' class.
                            If DeficitConstant Then
                                If extraString.StartsWith("Percent Impervious Area") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "PctImp", actualValue, False)
                                    ImportValueToTable(tableLossRate_DeficitConstant, "FeatureID", currentSubbasinID, "PctImp", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Deficit") Then
                                    ImportValueToTable(tableLossRate_DeficitConstant, "FeatureID", currentSubbasinID, "IDeficit", actualValue, True)
                                End If
                                If extraString.StartsWith("Maximum Deficit") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "MaxDeficit", actualValue, False)
                                    ImportValueToTable(tableLossRate_DeficitConstant, "FeatureID", currentSubbasinID, "MaxDeficit", actualValue, True)
                                End If
                                If extraString.StartsWith("Constant Loss Rate") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "ConstLoss", actualValue, False)
                                    ImportValueToTable(tableLossRate_DeficitConstant, "FeatureID", currentSubbasinID, "ConstLoss", actualValue, True)
                                End If
                                If extraString.StartsWith("Recovery Rate") Then
                                    rateCount += 1
                                    ' Each "Recovery Rate" line goes to the next numbered column,
                                    ' so the first fills RRate1 and the third fills RRate3.
                                    ImportValueToTable(tableLossRate_DeficitConstant, "FeatureID", currentSubbasinID, "RRate" + CStr(rateCount), actualValue, True)
                                End If
                            End If
                            '* load specifics -- SMA
                            If SMA Then
                                If extraString.StartsWith("Percent Impervious Area") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "PctImp", actualValue, False)
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "PctImp", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Canopy Storage Percent") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "ICanopy", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Surface Storage Percent") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "ISurface", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Soil Storage Percent") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "ISoil", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Gw1 Storage Percent") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "IGw1", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Gw2 Storage Percent") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "IGw2", actualValue, True)
                                End If
                                If extraString.StartsWith("Canopy Maximum Storage") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "MaxCanopS", actualValue, True)
                                End If
                                If extraString.StartsWith("Surface Maximum Storage") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "MaxSurfS", actualValue, True)
                                End If
                                If extraString.StartsWith("Surface Maximum Infiltration") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "MaxSurfI", actualValue, True)
                                End If
                                If extraString.StartsWith("Soil Maximum Infiltration") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "MaxSoilI", actualValue, True)
                                End If
                                If extraString.StartsWith("Soil Maximum Storage") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "MaxSoilS", actualValue, True)
                                End If
                                If extraString.StartsWith("Surface Tension Storage") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "SoilTensS", actualValue, True)
                                End If
                                If extraString.StartsWith("Surface Maximum Percolation") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "MaxSoilPer", actualValue, True)
                                End If
                                If extraString.StartsWith("Groundwater 1 Maximum Storage") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "GW1MaxS", actualValue, True)
                                End If
                                If extraString.StartsWith("Groundwater 2 Maximum Storage") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "GW2MaxS", actualValue, True)
                                End If
                                If extraString.StartsWith("Groundwater 1 Maximum Percolation") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "GW1MaxPer", actualValue, True)
                                End If
                                If extraString.StartsWith("Groundwater 2 Maximum Percolation") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "GW2MaxPer", actualValue, True)
                                End If
                                If extraString.StartsWith("Groundwater 1 Storage Coefficient") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "GW1Stor", actualValue, True)
                                End If
                                If extraString.StartsWith("Groundwater 2 Storage Coefficient") Then
                                    ImportValueToTable(tableLossRate_SMA, "FeatureID", currentSubbasinID, "GW2Stor", actualValue, True)
                                End If
                            End If
                            '* load specifics -- GSMA
                            Dim etCount As Integer
                            ' The gridded SMA branch reads impervious area, the first four
                            ' initial-storage percentages and the ET lines. It reads none of the
                            ' maximum-storage or groundwater lines that the non-gridded branch
                            ' reads.
                            If GSMA Then
                                If extraString.StartsWith("Percent Impervious Area") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "PctImp", actualValue, False)
                                    ImportValueToTable(tableLossRate_GSMA, "FeatureID", currentSubbasinID, "PctImp", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Canopy Storage Percent") Then
                                    ImportValueToTable(tableLossRate_GSMA, "FeatureID", currentSubbasinID, "ICanopy", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Surface Storage Percent") Then
                                    ImportValueToTable(tableLossRate_GSMA, "FeatureID", currentSubbasinID, "ISurface", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Soil Storage Percent") Then
                                    ImportValueToTable(tableLossRate_GSMA, "FeatureID", currentSubbasinID, "ISoil", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Gw1 Storage Percent") Then
                                    ImportValueToTable(tableLossRate_GSMA, "FeatureID", currentSubbasinID, "IGw1", actualValue, True)
                                End If
                                If extraString.StartsWith("Use ET in Tension Zone") Then
                                    etCount += 1
                                    ' Repeated "Use ET in Tension Zone" lines fill UseET1, UseET2
                                    ' and so on, in file order.
                                    ImportValueToTable(tableLossRate_GSMA, "FeatureID", currentSubbasinID, "UseET" + CStr(etCount), actualValue, True)
                                End If
                            End If
                            '* load specifics -- GSCS
                            If GSCS Then
                                If extraString.StartsWith("Potential Retention Scale Factor") Then
                                    ImportValueToTable(tableLossRate_GSCS, "FeatureID", currentSubbasinID, "PRetention", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Abstraction") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "InitAbst", actualValue, False)
                                    ImportValueToTable(tableLossRate_GSCS, "FeatureID", currentSubbasinID, "InitAbst", actualValue, True)
                                End If
                            End If
                            '* load specifics -- Exponential
                            If EXP Then
                                If extraString.StartsWith("Percent Impervious Area") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "PctImp", actualValue, False)
                                    ImportValueToTable(tableLossRate_EXP, "FeatureID", currentSubbasinID, "PctImp", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Loss") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "InitLoss", actualValue, False)
                                    ImportValueToTable(tableLossRate_EXP, "FeatureID", currentSubbasinID, "ILoss", actualValue, True)
                                End If
                                If extraString.StartsWith("Precip Exponent") Then
                                    ImportValueToTable(tableLossRate_EXP, "FeatureID", currentSubbasinID, "PrecipExp", actualValue, True)
                                End If
                                If extraString.StartsWith("Start Loss Coefficient") Then
                                    ImportValueToTable(tableLossRate_EXP, "FeatureID", currentSubbasinID, "StartLoss", actualValue, True)
                                End If
                                If extraString.StartsWith("Loss Coefficient Ratio") Then
                                    ImportValueToTable(tableLossRate_EXP, "FeatureID", currentSubbasinID, "LossRatio", actualValue, True)
                                End If
                            End If
                            '* load specifics -- Deficit  Constant
                            If GDficitConstant Then
                                If extraString.StartsWith("Initial Scale") Then
                                    ImportValueToTable(pTbl, "FeatureID", currentSubbasinID, "InitScale", actualValue, True)
                                End If
                                If extraString.StartsWith("Maximum Scale") Then
                                    ImportValueToTable(pTbl, "FeatureID", currentSubbasinID, "Maximum Scale", actualValue, True)
                                End If
                                If extraString.StartsWith("Constant Scale") Then
                                    ImportValueToTable(pTbl, "FeatureID", currentSubbasinID, "Constant Scale", actualValue, True)
                                End If
                                If extraString.StartsWith("Impervious Scale") Then
                                    ImportValueToTable(pTbl, "FeatureID", currentSubbasinID, "Impervious Scale", actualValue, True)
                                End If
                            End If

                            '* load specifics - Clark
                            If Clark Then
                                If extraString.StartsWith("Time of Concentration") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "Tc", actualValue, False)
                                    ImportValueToTable(tablTransf_Clark, "FeatureID", currentSubbasinID, "Tc", actualValue, True)
                                End If
                                If extraString.StartsWith("Storage Coefficient") Then
                                    ImportValueToTable(tablTransf_Clark, "FeatureID", currentSubbasinID, "StoreCoeff", actualValue, True)
                                End If
                            End If
                            '* load specifics - ModClark
                            If Modified_Clark Then
                                If extraString.StartsWith("Time of Concentration") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "Tc", actualValue, False)
                                    ImportValueToTable(tablTransf_ModClark, "FeatureID", currentSubbasinID, "Tc", actualValue, True)
                                End If
                                If extraString.StartsWith("Storage Coefficient") Then
                                    ImportValueToTable(tablTransf_ModClark, "FeatureID", currentSubbasinID, "StoreCoeff", actualValue, True)
                                End If
                            End If
                            '* load specifics - SCS
                            If SCSunitHydro Then
                                If extraString.StartsWith("Lag") Then
                                    ' The file value is divided by 60 before it is stored, in the
                                    ' feature class and the model table alike, so 90 is stored as
                                    ' 1.5. CDbl throws on a non-numeric value, which ends the
                                    ' import.
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "BasinLag", CStr(CDbl(actualValue) / 60), False)
                                    ImportValueToTable(tablTransf_SCS, "FeatureID", currentSubbasinID, "BasinLag", CStr(CDbl(actualValue) / 60), True)
                                End If
                            End If
                            '* load specifics - Snyder
                            If Snyder Then
                                ' Only lines starting with SnyderTp or SnyderCp are read. They are
                                ' stored as read, with none of the division applied to the SCS
                                ' lag.
                                If extraString.StartsWith("SnyderTp") Then
                                    ImportValueToTable(tablTransf_Snyder, "FeatureID", currentSubbasinID, "SnyderTp", actualValue, True)
                                End If
                                If extraString.StartsWith("SnyderCp") Then
                                    ImportValueToTable(tablTransf_Snyder, "FeatureID", currentSubbasinID, "SnyderCp", actualValue, True)
                                End If
                            End If
                            '* load specifics -- S-Graph
                            If UserSpecSGraph Then
                                ' The S-Graph line gives the graph name. Its Lag is divided by 60
                                ' like the SCS lag, so 30 is stored as 0.5.
                                If extraString.StartsWith("S-Graph") Then
                                    ImportValueToTable(tablTransf_SGraph, "FeatureID", currentSubbasinID, "SGraph", actualValue, True)
                                End If
                                If extraString.StartsWith("Lag") Then
                                    ImportValueToTable(pFC, apfieldsubbasinName.Name, currentSubbasinName, "BasinLag", CStr(CDbl(actualValue) / 60), False)
                                    ImportValueToTable(tablTransf_SGraph, "FeatureID", currentSubbasinID, "BasinLag", CStr(CDbl(actualValue) / 60), True)
                                End If
                            End If
                            '* load specifics -- User-Spec UH
                            If UserUH Then
                                ' Only the unit hydrograph name is stored, in UHGraph. No value
                                ' from this method reaches the feature class.
                                If extraString.StartsWith("Unit Hydrograph name") Then
                                    ImportValueToTable(tablTransf_UserSpecUHGraph, "FeatureID", currentSubbasinID, "UHGraph", actualValue, True)
                                End If
                            End If
                            '* load specifics -- Kinematic Wave
                            Dim onPlane1 As Boolean
                            Dim onPlane2 As Boolean
                            Dim onChannel1 As Boolean
                            Dim onChannel2 As Boolean
                            Dim onChannelMain As Boolean
                            ' Plane and channel flags are cleared at each block start, so until a
                            ' Plane or Channel line appears, no length, slope or roughness is
                            ' stored for the subbasin.
                            If KinematicWave Then
                                If extraString.StartsWith("Plane") Then
                                    ' A "Plane: 1" or "Plane: 2" line picks which plane's columns
                                    ' (P1 or P2) the following Length, Slope, Mannings N, Percent
                                    ' of Area and increment lines fill. The choice holds until the
                                    ' next Plane line.
                                    If actualValue.EndsWith("1") Then
                                        onPlane1 = True
                                        onPlane2 = False
                                    End If
                                    If actualValue.EndsWith("2") Then
                                        onPlane1 = False
                                        onPlane2 = True
                                    End If
                                End If
                                ' "Channel: 1", "Channel: 2" or "Channel: Main" selects the C1, C2
                                ' or CM columns. A Channel line does not clear the plane flags, so
                                ' a shared keyword such as "Length" writes to every column set
                                ' whose flag is on.
                                If extraString.StartsWith("Channel") Then
                                    If actualValue.EndsWith("1") Then
                                        onChannel1 = True
                                        onChannel2 = False
                                        onChannelMain = False
                                    End If
                                    If actualValue.EndsWith("2") Then
                                        onChannel1 = False
                                        onChannel2 = True
                                        onChannelMain = False
                                    End If
                                    If actualValue.EndsWith("Main") Then
                                        onChannel1 = False
                                        onChannel2 = False
                                        onChannelMain = True
                                    End If
                                End If
                                ' Keyword tests are prefix matches, so "Slope" here does not match
                                ' a "Side Slope" line, which only the channel sets read.
                                If onPlane1 Then
                                    If extraString.StartsWith("Length") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "P1Length", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Slope") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "P1Slope", actualValue, True)
                                    End If
                                    ' StartsWith is case-sensitive, so "Mannings N" here and
                                    ' "Mannings n" in the overbank and reach tests match
                                    ' differently capitalised lines.
                                    If extraString.StartsWith("Mannings N") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "P1Rough", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Percent of Area") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "P1PerArea", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Number of Incriments") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "P1MinSteps", actualValue, True)
                                    End If
                                End If
                                If onPlane2 Then
                                    If extraString.StartsWith("Length") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "P2Length", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Slope") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "P2Slope", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Mannings N") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "P2Rough", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Percent of Area") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "P2PerArea", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Number of Incriments") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "P2MinSteps", actualValue, True)
                                    End If
                                End If
                                ' Channels take more keywords than planes: Shape, Width (stored in
                                ' C1WidDia), Side Slope and the contributing area, in addition to
                                ' length, slope, roughness and increments.
                                If onChannel1 Then
                                    If extraString.StartsWith("Length") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C1Length", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Slope") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C1Slope", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Mannings N") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C1MN", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Shape") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C1Shape", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Width") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C1WidDia", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Side Slope") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C1SideS", actualValue, True)
                                    End If
                                    ' The keyword is matched exactly as spelled here, so only a
                                    ' line starting with "Constributing Area" is stored.
                                    If extraString.StartsWith("Constributing Area") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C1ConArea", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Number of Incriments") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C1MinSteps", actualValue, True)
                                    End If
                                End If
                                If onChannel2 Then
                                    If extraString.StartsWith("Length") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C2Length", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Slope") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C2Slope", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Mannings N") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C2MN", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Shape") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C2Shape", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Width") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C2WidDia", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Side Slope") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C2SideS", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Constributing Area") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C2ConArea", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Number of Incriments") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "C2MinSteps", actualValue, True)
                                    End If
                                End If
                                ' Main-channel values go to the CM columns. The main channel also
                                ' accepts Route Upstream, the Muskingum-Cunge choice and the three
                                ' Manning's n lines.
                                If onChannelMain Then
                                    If extraString.StartsWith("Length") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "CMLength", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Slope") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "CMSlope", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Mannings N") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "CMMN", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Shape") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "CMShape", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Width") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "CMWidDia", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Side Slope") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "CMSideS", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Constributing Area") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "CMConArea", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Number of Incriments") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "CMMinSteps", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Route Upstream") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "CMRouteUS", actualValue, True)
                                    End If
                                    ' Only the exact value "Yes" marks the main channel for
                                    ' Muskingum-Cunge and stores "MC" as its method.
                                    If extraString.StartsWith("Route with Muskingun Cunge") Then
                                        If actualValue = "Yes" Then
                                            routeWithMC = True
                                            ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "CMMethod", "MC", True)
                                        End If
                                    End If

                                    ' The overbank and main-channel n values are stored whenever
                                    ' the main channel is selected, whether or not Muskingum-Cunge
                                    ' was chosen.
                                    If extraString.StartsWith("Left Overbank Mannings n") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "LeftOBN", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Right Overbank Mannings n") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "RightOBN", actualValue, True)
                                    End If
                                    If extraString.StartsWith("Main Channel Mannings n") Then
                                        ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "ChannelN", actualValue, True)
                                    End If
                                End If
                            End If
                            '* load specifics -- Recession
                            If recession Then
                                If extraString.StartsWith("Recession Factor") Then
                                    ImportValueToTable(tablBaseflow_Reces, "FeatureID", currentSubbasinID, "Recession", actualValue, True)

                                End If
                                ' "Flow / Area Ratio" and "Initial Flow" both fill InitialFlo and
                                ' record in IFloType how the value is expressed. When both lines
                                ' occur, the later one wins.
                                If extraString.StartsWith("Flow / Area Ratio") Then

                                    ImportValueToTable(tablBaseflow_Reces, "FeatureID", currentSubbasinID, "InitialFlo", actualValue, True)
                                    ImportValueToTable(tablBaseflow_Reces, "FeatureID", currentSubbasinID, "IFloType", "Discharge Per Area", True)
                                End If
                                If extraString.StartsWith("Initial Flow") Then

                                    ImportValueToTable(tablBaseflow_Reces, "FeatureID", currentSubbasinID, "InitialFlo", actualValue, True)
                                    ImportValueToTable(tablBaseflow_Reces, "FeatureID", currentSubbasinID, "IFloType", "Discharge", True)
                                End If
                                ' "Flow to Peak Ratio" and "Threshold Flow" share the Threshold
                                ' column in the same way, with ThresType recording which kind was
                                ' read.
                                If extraString.StartsWith("Flow to Peak Ratio") Then

                                    ImportValueToTable(tablBaseflow_Reces, "FeatureID", currentSubbasinID, "Threshold", actualValue, True)
                                    ImportValueToTable(tablBaseflow_Reces, "FeatureID", currentSubbasinID, "ThresType", "Ratio To Peak", True)
                                End If
                                If extraString.StartsWith("Threshold Flow") Then

                                    ImportValueToTable(tablBaseflow_Reces, "FeatureID", currentSubbasinID, "Threshold", actualValue, True)
                                    ImportValueToTable(tablBaseflow_Reces, "FeatureID", currentSubbasinID, "ThresType", "Threshold Discharge", True)
                                End If
                            End If
                            '* load specifics -- Monthly Constant
                            Dim rateCntr As Integer
                            ' Example: the third "Monthly Rate" line in a block goes to Flow3. The
                            ' counter restarts at the next block's reset.
                            If monthlyConstant Then
                                If extraString.StartsWith("Monthly Rate") Then
                                    rateCntr += 1
                                    ' "Monthly Rate" lines fill Flow1, Flow2 and so on, one column
                                    ' per line in file order.
                                    ImportValueToTable(tablBaseflow_MC, "FeatureID", currentSubbasinID, "Flow" + CStr(rateCntr), actualValue, True)
                                End If
                            End If
                            '* load specifics -- Linear Reservoir
                            Dim gw1Counter As Integer
                            Dim gw2Counter As Integer
                            Dim flowCounter As Integer
                            If linearReservoir Then
                                ' Each of these three keywords has its own counter, so the nth
                                ' line of a kind fills the nth numbered column. The second
                                ' "Groundwater Storage Coefficient" line, for example, goes to
                                ' GW2Storage.
                                If extraString.StartsWith("Number Groundwater Reservoirs") Then
                                    flowCounter += 1
                                    ImportValueToTable(tablBaseflow_LR, "FeatureID", currentSubbasinID, "GW" + CStr(flowCounter) + "Flow", actualValue, True)
                                End If
                                If extraString.StartsWith("Groundwater Storage Coefficient") Then
                                    gw1Counter += 1
                                    ImportValueToTable(tablBaseflow_LR, "FeatureID", currentSubbasinID, "GW" + CStr(gw1Counter) + "Storage", actualValue, True)
                                End If
                                ' In the linear-reservoir branch, "Initial Flow" fills InitFLow1,
                                ' InitFLow2 and so on. The recession branch uses the same keyword
                                ' for InitialFlo, and both write when both flags are set.
                                If extraString.StartsWith("Initial Flow") Then
                                    gw2Counter += 1
                                    ImportValueToTable(tablBaseflow_LR, "FeatureID", currentSubbasinID, "InitFLow" + CStr(gw2Counter), actualValue, True)
                                End If
                            End If
                            '* load specifics -- Bounded REc
                            Dim rate2Count As Integer
                            If boundedRecession Then
                                If extraString.StartsWith("Recession Factor") Then
                                    ImportValueToTable(tableBaseflow_BR, "FeatureID", currentSubbasinID, "Recession", actualValue, True)

                                End If
                                ' Here Flow / Area Ratio fills InitialFlo with no type column,
                                ' unlike the recession branch, which also records IFloType.
                                If extraString.StartsWith("Flow / Area Ratio") Then
                                    ImportValueToTable(tableBaseflow_BR, "FeatureID", currentSubbasinID, "InitialFlo", actualValue, True)
                                End If
                                If extraString.StartsWith("Monthly Limit") Then
                                    rate2Count += 1
                                    ' "Monthly Limit" lines fill FlowLimit1, FlowLimit2 and so on,
                                    ' in the order they appear.
                                    ImportValueToTable(tableBaseflow_BR, "FeatureID", currentSubbasinID, "FlowLimit" + CStr(rate2Count), actualValue, True)
                                End If
                            End If
                            ' Method flags and counters start clear for each subbasin block.
                            If firstLine Then
                                ' This runs after the header's own tests, so flags left over from
                                ' the previous block are still set during the header pass. The
                                ' header text matches no parameter keyword, so nothing is written
                                ' then.
                                DeficitConstant = False : SCS = False : GandA = False : InitialConstant = False : SMA = False
                                GSMA = False : GSCS = False : EXP = False : GDficitConstant = False
                                Clark = False : Modified_Clark = False : SCSunitHydro = False : Snyder = False
                                UserSpecSGraph = False : UserUH = False : KinematicWave = False
                                onPlane1 = False : onPlane2 = False : onChannel1 = False : onChannel2 = False : onChannelMain = False
                                recession = False : monthlyConstant = False : linearReservoir = False : boundedRecession = False
                                ' The seven column counters restart at 0, so numbered columns such
                                ' as RRate1 or Flow1 are filled from 1 in every block.
                                rateCount = 0 : etCount = 0 : rateCntr = 0 : gw1Counter = 0 : gw2Counter = 0 : flowCounter = 0 : rate2Count = 0
                                firstLine = False
                            End If
                            ' END OF RECORD
                            input = sin.ReadLine()
                            ' End of file inside a block ends it normally. The CMMethod write
                            ' after the loop still runs, and the outer loop then stops at its own
                            ' ReadLine.
                            If input Is Nothing Then
                                found = True
                            Else
                                ' Only space characters are trimmed from continuation lines, while
                                ' the first line of a block is trimmed of all whitespace. A line
                                ' that still starts with a tab matches no StartsWith test.
                                extraString = input.Trim(CChar(" "))
                                ' The "End" line closes the block. The outer loop then reads past
                                ' it at its own ReadLine, so the next header is seen by the outer
                                ' tests.
                                If extraString.StartsWith("End") Then
                                    found = True
                                End If
                            End If
                        End While
                        ' After each block, a subbasin whose main channel was not marked "Yes"
                        ' gets "KW" in CMMethod. With createNew True this creates a
                        ' Transform_KinematicWave row for the subbasin whatever transform was
                        ' read.
                        If Not routeWithMC Then
                            ' Example: a block whose main channel was marked "Yes" has CMMethod
                            ' "MC" from inside the loop, and every other block with a known ID
                            ' gets "KW" here.
                            ImportValueToTable(tablTransf_KinematicWave, "FeatureID", currentSubbasinID, "CMMethod", "KW", True)
                        End If
                    End If
                End If

                '* Reaches
                If extraString.StartsWith("Reach") Then
                    Dim eoBlock As Boolean = False
                    ' Same name rule as for subbasins: the text after the first colon, trimmed.
                    Dim currentReachName As String = extraString.Split(CChar(":"))(1).Trim()
                    Dim currentReachID As Long = 0
                    ' Reaches are matched by name against the river feature class, and their model
                    ' rows are keyed by its HydroID.
                    GetFeatureIDFromName(pFCRiver, apfieldRiverName.Name, currentReachName, apfieldHYDROID.Name, currentReachID)
                    ' As with subbasins, an ID left at 0 skips the block, and its lines then pass
                    ' through the outer loop without effect.
                    If currentReachID <> 0 Then
                        eoBlock = False
                        ' Keeps the last value that had a colon, under the same split rule as the
                        ' subbasin loop.
                        Dim actualValue As String

                        ' These flags have initializers and are declared outside the inner loop,
                        ' so they reset to False each time a new reach block starts, unlike the
                        ' subbasin flags, which need the firstLine reset.
                        Dim ModMuskingumCunge As Boolean = False
                        Dim KinematicWave As Boolean = False
                        Dim Muskingum As Boolean = False
                        Dim Lag As Boolean = False
                        Dim StraddleStagger As Boolean = False
                        Dim ModifiedPuls As Boolean = False
                        ' The block runs until a line starting with "End" or end of file. Routing
                        ' flags set by a Route line stay on for the rest of the block.
                        While Not eoBlock
                            If extraString.Split(CChar(":")).GetUpperBound(0) > 0 Then
                                actualValue = extraString.Split(CChar(":"))(1).Trim()
                            End If
                            ' Only a line starting with "Route" sets the routing flags. Flags stay
                            ' set for the rest of the loop, as with the subbasin flags.
                            If extraString.StartsWith("Route") Then
                                ImportValueToTable(pFCRiver, apfieldRiverName.Name, currentReachName, "RouteMet", actualValue, False)
                                ' Example: "Route: Muskingum Cunge" sets only ModMuskingumCunge,
                                ' because a value ending in "Cunge" does not end with "Muskingum".
                                ' The method text is stored in RouteMet on the river feature.
                                If actualValue.EndsWith("Muskingum Cunge") Then ModMuskingumCunge = True
                                If actualValue.EndsWith("Kinematic Wave") Then KinematicWave = True
                                If actualValue.EndsWith("Muskingum") Then Muskingum = True
                                If actualValue.EndsWith("Lag") Then Lag = True
                                If actualValue.EndsWith("Straddle Stagger") Then StraddleStagger = True
                                If actualValue.EndsWith("Modified Puls") Then ModifiedPuls = True
                            End If
                            '* load specifics -- Modified Muskingum Cunge
                            If ModMuskingumCunge Then
                                ' For Muskingum-Cunge the "Channel" line carries the channel
                                ' shape, which is stored in ChnShape.
                                If extraString.StartsWith("Channel") Then
                                    ImportValueToTable(tablRouteMC, "FeatureID", currentReachID, "ChnShape", actualValue, True)
                                End If
                                ' Length, Energy Slope and Side Slope use the same column names as
                                ' the kinematic wave table, but here they go to
                                ' Route_MuskingumCunge.
                                If extraString.StartsWith("Length") Then
                                    ImportValueToTable(tablRouteMC, "FeatureID", currentReachID, "ReachLen", actualValue, True)
                                End If
                                If extraString.StartsWith("Energy Slope") Then
                                    ImportValueToTable(tablRouteMC, "FeatureID", currentReachID, "EnergySlp", actualValue, True)
                                End If
                                If extraString.StartsWith("Side Slope") Then
                                    ImportValueToTable(tablRouteMC, "FeatureID", currentReachID, "ChnSdSlp", actualValue, True)
                                End If
                                ' "Mannings n" with a lowercase n is the channel value. The
                                ' overbank lines below use an uppercase N and are matched
                                ' separately.
                                If extraString.StartsWith("Mannings n") Then
                                    ImportValueToTable(tablRouteMC, "FeatureID", currentReachID, "ChnManN", actualValue, True)
                                End If
                                If extraString.StartsWith("Width") Then
                                    ImportValueToTable(tablRouteMC, "FeatureID", currentReachID, "ChnWidth", actualValue, True)
                                End If
                                ' A diameter goes to ChnDia, apart from the width in ChnWidth, so
                                ' both can be stored for the same reach.
                                If extraString.StartsWith("Diameter") Then
                                    ImportValueToTable(tablRouteMC, "FeatureID", currentReachID, "ChnDia", actualValue, True)
                                End If
                                If extraString.StartsWith("Left Overbank Mannings N") Then
                                    ImportValueToTable(tablRouteMC, "FeatureID", currentReachID, "LOManN", actualValue, True)
                                End If
                                If extraString.StartsWith("Right Overbank Mannings N") Then
                                    ImportValueToTable(tablRouteMC, "FeatureID", currentReachID, "ROManN", actualValue, True)
                                End If
                                ' The cross section name is stored as text. Everything after the
                                ' first colon is kept, up to any second colon.
                                If extraString.StartsWith("Cross Section Name") Then
                                    ImportValueToTable(tablRouteMC, "FeatureID", currentReachID, "CSName", actualValue, True)
                                End If
                            End If
                            '* load specifics -- Kinematic Wave
                            If KinematicWave Then
                                ' Kinematic wave routing takes the channel shape, geometry,
                                ' roughness and step count, but none of the overbank values.
                                If extraString.StartsWith("Channel") Then
                                    ImportValueToTable(tablRouteKin, "FeatureID", currentReachID, "ChnShape", actualValue, True)
                                End If
                                If extraString.StartsWith("Length") Then
                                    ImportValueToTable(tablRouteKin, "FeatureID", currentReachID, "ReachLen", actualValue, True)
                                End If
                                If extraString.StartsWith("Energy Slope") Then
                                    ImportValueToTable(tablRouteKin, "FeatureID", currentReachID, "EnergySlp", actualValue, True)
                                End If
                                If extraString.StartsWith("Side Slope") Then
                                    ImportValueToTable(tablRouteKin, "FeatureID", currentReachID, "ChnSdSlp", actualValue, True)
                                End If
                                If extraString.StartsWith("Mannings n") Then
                                    ImportValueToTable(tablRouteKin, "FeatureID", currentReachID, "ChnManN", actualValue, True)
                                End If
                                If extraString.StartsWith("Width") Then
                                    ImportValueToTable(tablRouteKin, "FeatureID", currentReachID, "ChnWidth", actualValue, True)
                                End If
                                ' The keyword and the column both use the spelling "Incriments",
                                ' which is how they are matched and written.
                                If extraString.StartsWith("Number of Incriments") Then
                                    ImportValueToTable(tablRouteKin, "FeatureID", currentReachID, "Incriments", actualValue, True)
                                End If
                            End If
                            '* load specifics -- Muskingum
                            If Muskingum Then
                                ' Muskingum K, X and Steps are stored as read in Route_Muskingum,
                                ' with no unit change.
                                If extraString.StartsWith("Muskingum K") Then
                                    ImportValueToTable(tablRouteMusk, "FeatureID", currentReachID, "MuskingumK", actualValue, True)
                                End If
                                If extraString.StartsWith("Muskingum X") Then
                                    ImportValueToTable(tablRouteMusk, "FeatureID", currentReachID, "MuskingumX", actualValue, True)
                                End If
                                If extraString.StartsWith("Muskingum Steps") Then
                                    ImportValueToTable(tablRouteMusk, "FeatureID", currentReachID, "MuskingumS", actualValue, True)
                                End If
                            End If
                            '* load Lag
                            If Lag Then
                                ' The reach lag is stored as read, without the division by 60
                                ' applied to subbasin lags.
                                If extraString.StartsWith("Lag") Then
                                    ImportValueToTable(tablRouteLag, "FeatureID", currentReachID, "BasinLag", actualValue, True)
                                End If
                            End If
                            If StraddleStagger Then
                                '* load specifics -- Straddle
                                If extraString.StartsWith("Lag") Then
                                    ImportValueToTable(tablRouteStrStg, "FeatureID", currentReachID, "Lag", actualValue, True)
                                End If
                                If extraString.StartsWith("Straddle Duration") Then
                                    ImportValueToTable(tablRouteStrStg, "FeatureID", currentReachID, "StraddleStg", actualValue, True)
                                End If
                            End If
                            '* load specifics -- Modified Puls
                            If ModifiedPuls Then
                                ' The Modified Puls keywords map to Subreaches, OutIsIn,
                                ' TableName, TableInDSS and InitialIn in Route_ModifiedPuls.
                                If extraString.StartsWith("Number of Reaches") Then
                                    ImportValueToTable(tablRouteModPls, "FeatureID", currentReachID, "Subreaches", actualValue, True)
                                End If
                                If extraString.StartsWith("Initial Outflow Equals Inflow") Then
                                    ImportValueToTable(tablRouteModPls, "FeatureID", currentReachID, "OutIsIn", actualValue, True)
                                End If
                                If extraString.StartsWith("Storage Outflow Table Name") Then
                                    ImportValueToTable(tablRouteModPls, "FeatureID", currentReachID, "TableName", actualValue, True)
                                End If
                                If extraString.StartsWith("Routing Table In DSS") Then
                                    ImportValueToTable(tablRouteModPls, "FeatureID", currentReachID, "TableInDSS", actualValue, True)
                                End If
                                ' For reaches, "Initial Flow" fills InitialIn. This is a different
                                ' table and column from the subbasin baseflow uses of the same
                                ' keyword.
                                If extraString.StartsWith("Initial Flow") Then
                                    ImportValueToTable(tablRouteModPls, "FeatureID", currentReachID, "InitialIn", actualValue, True)
                                End If
                            End If
                            ' END OF RECORD
                            input = sin.ReadLine()
                            If input Is Nothing Then
                                eoBlock = True
                            Else
                                extraString = input.Trim(CChar(" "))
                                ' The End line closes the reach block, and the outer ReadLine then
                                ' moves past it.
                                If extraString.StartsWith("End") Then
                                    eoBlock = True
                                End If
                            End If
                        End While
                    End If
                End If
                ' Skips any line that starts no Subbasin or Reach block, and steps past the "End"
                ' line of a finished block.
                input = sin.ReadLine()
            End While
            ' The edit operation and session are stopped, with edits saved, only after the whole
            ' file has been read. An exception jumps past these lines to the catch.
            ApConfigWork.Editor.StopOperation("Import Basin")
            ApConfigWork.Editor.StopEditing(True)
            ' Returned only when the whole file has been read. Failed single writes are absorbed
            ' by ImportValueToTable, so they do not prevent this message.
            Return "HMS file is successfully imported!"
        Catch ex As Exception
            ' The full exception text, stack trace included, becomes the result that the caller
            ' shows.
            outString = ex.ToString
            ' StopEditing gets False here where the success path passes True, so the session
            ' started by this call is closed without saving its edits.
            If editStarted Then
                ApConfigWork.Editor.StopOperation("Import Basin")
                ApConfigWork.Editor.StopEditing(False)
            End If
        Finally
            ' Runs on every exit, including the early returns for a cancelled dialog or a missing
            ' file, when no reader has been opened.
            m_activeview.Refresh()
            ' The reader is closed only if it was opened. The early returns and the exceptions
            ' raised before OpenText leave it Nothing.
            If (sin IsNot Nothing) Then
                sin.Close()
            End If
        End Try

        ' Reached only after the catch, so the value returned is the exception text. Every other
        ' path has already returned.
        Return outString
    End Function
    ''' <summary>
    ''' Finds the first row whose name field equals name and copies its ID field into featureID. On
    ''' no match, a missing ID field or an exception, featureID keeps the value passed in.
    ''' Exceptions come back as text instead of being thrown.
    ''' </summary>
    Function GetFeatureIDFromName(ByVal table As ITable, _
                                  ByVal nameField As String, _
                                  ByVal name As String, _
                                  ByVal featureIDField As String, _
                                  ByRef featureID As Long) As String
        ' Held outside the Try so the Finally can release it if an exception comes before the
        ' in-line release.
        Dim m_cursor As ICursor = Nothing
        Try
            Dim queryFilter As IQueryFilter = New QueryFilter
            ' Single quotes in the name are doubled for the SQL literal, so Bear's Creek becomes
            ' 'Bear''s Creek'. The field name is inserted as given.
            queryFilter.WhereClause = nameField + " = '" + Replace(name, "'", "''") + "'"
            ' The non-recycling search (False) yields a row object that stays valid after the
            ' cursor is released just below.
            m_cursor = table.Search(queryFilter, False)
            ' With duplicate names, only the first row returned is used.
            Dim row As IRow = m_cursor.NextRow()
            ' The cursor is released as soon as the first row is read. Duplicate names are never
            ' visited.
            Call System.Runtime.InteropServices.Marshal.ReleaseComObject(m_cursor)
            m_cursor = Nothing
            If Not (row Is Nothing) Then
                ' FindField returns -1 when the ID column is missing. In that case featureID is
                ' left as passed in and "" is still returned.
                Dim fieldIndex As Long = table.FindField(featureIDField)
                If (fieldIndex <> -1) Then
                    ' A null ID value throws on the cast. The catch then returns the message and
                    ' featureID is unchanged.
                    featureID = CType(row.Value(fieldIndex), Long)
                End If
            End If
            ' "" is returned whether or not a row matched. Callers therefore learn about a miss
            ' only from featureID keeping its starting value, which ImportHMSFileWk sets to 0.
            Return ""
        Catch ex As Exception
            ' The exception text is returned, not thrown, so ImportHMSFileWk carries on with the
            ' ID still at 0 and skips that block.
            Return ex.ToString()
        Finally
            If Not (m_cursor Is Nothing) Then
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(m_cursor)
                m_cursor = Nothing
                ' The forced collection only runs when the cursor was not released in the Try,
                ' which happens only if an exception came between Search and the release.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Finds the row whose idField equals id, optionally creates it, then writes fieldValue into
    ''' fieldName. A fieldName not in the table is skipped without error. Returns "" or the
    ''' exception text; callers in this class ignore it, so a failed write does not stop the import.
    ''' </summary>
    Function ImportValueToTable(ByVal modelTable As ITable, _
                                ByVal idField As String, _
                                ByVal id As Object, _
                                ByVal fieldName As String, _
                                ByVal fieldValue As String, _
                                Optional ByVal createNew As Boolean = True) As String
        ' Held outside the Try so the Finally can release it when an exception comes before the
        ' release that follows NextRow.
        Dim m_cursor As ICursor = Nothing
        Try
            ' For each basin create a feature if it doesn't exist, and set the value in the model table
            Dim queryFilter As IQueryFilter = New QueryFilterClass
            ' String ids are quoted with single quotes doubled. Other ids are written unquoted, so
            ' a HydroID of 42 gives "FeatureID = 42".
            If TypeOf id Is String Then
                ' Example: a subbasin name "W120" passed as the id builds "NAME = 'W120'", using
                ' the NAME-tagged column that ImportHMSFileWk passes as idField.
                queryFilter.WhereClause = idField + " = '" + Replace(CStr(id), "'", "''") + "'"
            Else
                ' HydroIDs arrive as Long, so they take this unquoted branch through CStr.
                queryFilter.WhereClause = idField + " = " + CStr(id)
            End If
            ' Non-recycling search, so the row read next stays usable after its cursor is
            ' released.
            m_cursor = modelTable.Search(queryFilter, False)
            ' Only the first matching row is updated. Further rows with the same id are left
            ' unchanged.
            Dim row As IRow = m_cursor.NextRow()
            Call System.Runtime.InteropServices.Marshal.ReleaseComObject(m_cursor)
            m_cursor = Nothing
            ' With createNew False, which every feature-class write uses, a missing row means
            ' nothing is written and "" is returned.
            If (row Is Nothing) Then
                If (createNew) Then
                    ' A new row is stored once with only its id, then stored again below with the
                    ' value. If idField is not in the table, the new row is never given an id.
                    row = modelTable.CreateRow()
                    Dim fieldIndex As Long = modelTable.FindField(idField)
                    If (fieldIndex <> -1) Then
                        ' The id is assigned as the Object passed in, a Long HydroID for
                        ' model-table writes, before the first Store.
                        row.Value(fieldIndex) = id
                        row.Store()
                    End If
                End If
            End If
            ' The row here is either the first match found by the search or the one just created.
            ' A second row with the same id is never touched.
            If Not (row Is Nothing) Then
                Dim fieldIndex As Long = modelTable.FindField(fieldName)
                If (fieldIndex <> -1) Then
                    ' The value is assigned as text. The table converts it to the field's type,
                    ' and a failed conversion throws into the catch.
                    row.Value(fieldIndex) = fieldValue
                    ' Every value is stored on its own, so each parameter line costs one search
                    ' and at least one Store.
                    row.Store()
                End If
            End If
            ' "" is also returned when the row was missing and not created, or when the field was
            ' missing, so callers cannot tell these cases from a real write.
            Return ""
        Catch ex As Exception
            ' Returning the text instead of throwing keeps the import running. The failed value is
            ' simply absent from the table.
            Return ex.ToString()
        Finally
            If Not (m_cursor Is Nothing) Then
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(m_cursor)
                ' The cursor was already released in the Try on the normal path, so this branch
                ' only runs after an early exception.
                m_cursor = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
        End Try
    End Function
End Class
