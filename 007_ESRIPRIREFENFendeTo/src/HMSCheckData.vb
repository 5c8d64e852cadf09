' Checks an HMS model skeleton held in four map layers (River, Subbasin, Centroid and
' ProjectPoint) for consistency, and writes the findings to a text log in a folder beside the map
' document. OnClick caches the document, focus map and active view in fields, and HMSCheckDataWp
' then declares the layers and fields it needs and has the program manager resolve them.
' HMSCheckDataWk opens the log and runs five checks in a fixed order: name and ID uniqueness,
' river containment, centroid containment, river connectivity and project point relevance. Each
' check writes to the same StreamWriter and returns a problem count, and most return -1 on a
' runtime error. The counts become a summary in the log and a message that OnClick shows, offering
' to open the log; a user cancel inside a check is rethrown and reaches HMSCheckDataWk's handler
' as an exception.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Editor
''' <summary>
''' Registers the command with COM under the three identifier constants declared below, so the host
''' can create it by its class ID.
''' </summary>
<ComClass(HMSCheckData.ClassId, HMSCheckData.InterfaceId, HMSCheckData.EventsId)> _
Public Class HMSCheckData
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' Class, interface and event identifiers read by the ComClass attribute; changing any of them
    ''' changes the COM identity under which the command is registered.
    ''' </summary>
    Public Const ClassId As String = "84DB744A-A514-4C85-BB47-312B5D97A749"
    Public Const InterfaceId As String = "A1131C34-E2BC-4E5B-8BBD-25FECE56486B"
    Public Const EventsId As String = "C50843B5-4B42-4E68-ACE6-81A5C0E991AF"
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" ( _
         ByVal hwnd As Long, _
         ByVal lpOperation As String, _
         ByVal lpFile As String, _
         ByVal lpParameters As String, _
         ByVal lpDirectory As String, _
         ByVal nShowCmd As Long) _
        As Long
    ''' <summary>
    ''' Show-window value of the kind passed as nShowCmd to the ShellExecute declaration above.
    ''' </summary>
    Private Const SW_SHOWNORMAL As Integer = 1
#Region "Private variables"
    ''' <summary>
    ''' Host application received as the hook in OnCreate; its Document, and later its status bar,
    ''' are read from it.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' Document, focus map and active view are reassigned from m_app on every OnClick; the check
    ''' methods read m_doc.SearchTolerance and refresh m_activeview, so they depend on OnClick
    ''' having run first.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created in OnClick and reused by HMSCheckDataWk, so calling HMSCheckDataWk on a command
    ''' whose OnClick has not run finds it still Nothing.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Topic text that HMSCheckDataWp turns into the anchor of the help link and passes on as the
    ''' function name.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen

#End Region

#Region "HMSCheckData"

    ''' <summary>
    ''' Fills the BaseCommand display fields and help settings when the host creates the command; no
    ''' map or document is touched here.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Me.m_app = hook
        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Check Data"
        m_message = "Check Data"
        ' Internal command name is the category and caption joined by an underscore, for example a
        ' category "Tools" gives "Tools_Check Data".
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption

        ' Loads the configuration at creation so that the help file name is known for the
        ' command's help property; OnClick loads it again before every run.
        ApConfig.initConfig("BrinoDor.xml", False)
        m_helpFile = ApConfig.helpFileName

        'get the help topic dynamically
        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "CheckData", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyFunctionName), "", "")
        ' IIf evaluates both branches before choosing; an empty configured name falls back to the
        ' caption "Check Data".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

        ' The topic used by the run is this fixed text; the help link built in HMSCheckDataWp
        ' becomes "...#HMS_Data_Check".
        m_helpTopic = "HMS Data Check"
    End Sub


    ''' <summary>
    ''' Entry point when the user clicks the command: it refreshes the cached map objects, checks
    ''' preconditions, runs the check and reports the result, showing any exception in a message box
    ''' instead of passing it to the host.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' A map object also implements IActiveView, so the same focus map is kept here for the
            ' Refresh calls made after each check.
            m_activeview = m_map
            Dim sMsg As String = ""
            ' The log folder is derived from the map document's path, so an unsaved document stops
            ' the run here before any layer is resolved.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                sMsg = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(sMsg, vbInformation, m_caption)
                Return
            End If

            ' The configuration is reloaded before each run; if it cannot be loaded, the user is
            ' told and nothing is checked.
            If Not ApConfig.initConfig("BrinoDor.xml", False) Then
                sMsg = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(sMsg, vbInformation, m_caption)
                Return
            End If

            ' Cursor object shared with HMSCheckDataWk, which sets it again at the start of the
            ' check.
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            'check data
            Dim logFileName As String = Nothing
            ' The result message and the log path both come back by reference; an empty message
            ' means no dialog at all, which is also what happens when layer resolution fails
            ' without an error object.
            HMSCheckDataWp(sMsg, logFileName)
            If sMsg = "" Then

            ElseIf sMsg <> CStr(20000) Then
                sMsg = sMsg & _
                vbNewLine & _
                "Would you like to see logfile ? " & _
                vbNewLine & _
                "LogFile=" & logFileName

                ' ApConfigBasic.ShowMsg is used here instead of MsgBox because its return value
                ' decides whether the log is opened.
                If ApConfigBasic.ShowMsg(sMsg, MsgBoxStyle.YesNo, m_caption) = MsgBoxResult.Yes Then
                    ' Opens the log file with Notepad through the VB Shell function, giving
                    ' Notepad the focus.
                    Shell("notepad " & logFileName, AppWinStyle.NormalFocus)
                End If
            End If
        Catch ex As Exception
            ' Any exception raised by the run, including a user cancel from inside a check, ends
            ' here as an information box titled with the caption.
            MsgBox(ex.Message, vbInformation, m_caption)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Declares the layers and fields the checks require, hands that definition to the program
    ''' manager to be matched against the current map, and on success runs HMSCheckDataWk on the
    ''' resolved layers; every failure is reported through exMessage rather than thrown.
    ''' </summary>
    Private Sub HMSCheckDataWp(ByRef exMessage As String, ByRef logFileName As String)
        Try

            ' Each layer and field created below is stored under its tag name, and the check
            ' methods later look them up by those same tags, so a tag changed here must be changed
            ' there too.
            Dim apLayers As New ApLayers
            Dim apLayer As ApLayer
            Dim apFields As ApFields
            Dim apField As ApField

            '********************************************************************************
            'River
            '********************************************************************************
            apLayer = apLayers.Create("River", True)

            apFields = apLayer.Fields
            ' Create builds a field specification marked as must-exist with the expected type, and
            ' Add files it under its tag name in the layer's collection.
            apField = apFields.Create("NAME", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DRAINID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("TO_NODE", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)
            ' The edited field collection is assigned back to the layer before the layer is added
            ' to the definition.
            apLayer.Fields = apFields

            apLayers.Add(apLayer, apLayer.TagName)

            '********************************************************************************
            'SubBasin
            '********************************************************************************
            apLayer = apLayers.Create("Subbasin", True)

            apFields = apLayer.Fields
            apField = apFields.Create("NAME", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)
            apLayer.Fields = apFields

            apLayers.Add(apLayer, apLayer.TagName)

            '********************************************************************************
            'Centroid
            '********************************************************************************
            apLayer = apLayers.Create("Centroid", True)
            apLayers.Add(apLayer, apLayer.TagName)

            '********************************************************************************
            'ProjectPoint
            '********************************************************************************
            apLayer = apLayers.Create("ProjectPoint", True)

            apFields = apLayer.Fields
            apField = apFields.Create("NAME", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("TYPE", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeSmallInteger)
            apFields.Add(apField, apField.TagName)
            apLayer.Fields = apFields

            apLayers.Add(apLayer, apLayer.TagName)

            Dim dcls As dCollection

            ' Request parameters for the program manager, each stored under a key taken from the
            ' resource strings: program name, help link, function name, minimum input count,
            ' default map and function library.
            Dim inputs As New dCollection

            inputs.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyProgName))
            ' Help link is the application path, help file name, a fixed page and an anchor made
            ' from the trimmed topic with spaces replaced, so "HMS Data Check" becomes
            ' "#HMS_Data_Check".
            inputs.Add(ApConfig.AppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyProgHelpTopic))
            inputs.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyFunctionName))
            ' Minimum number of inputs is given as 1.
            inputs.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyMinNumberInput))
            ' The current focus map's name is passed as the default map, which needs m_map to have
            ' been set by OnClick.
            inputs.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyDefaultMap))
            inputs.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyFunctionLibrary))

            ' Resolves the declared layers against the map; a Nothing result means no definition
            ' could be obtained and the operation is cancelled.
            dcls = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, inputs)
            If dcls Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Return
            End If

            'get return parameters
            apLayers = dcls.GetValue(0)
            ' With no resolved layers and no error object, exMessage is left as it was, so OnClick
            ' shows nothing; with resolved layers the check itself runs.
            If apLayers Is Nothing Then
                Dim apError As ApError = dcls.GetValue(1)
                If Not apError Is Nothing Then
                    exMessage = apError.Message
                    Return
                End If

            Else
                'Check Data
                HMSCheckDataWk(apLayers, exMessage, logFileName)

            End If

        Catch ex As Exception
            ' The full exception text, stack trace included, becomes the message that OnClick then
            ' shows with the log prompt.
            exMessage = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Runs the five checks against resolved layers and writes the log, returning the overall
    ''' outcome through exMessage and the log path through sFileName; it needs OnClick to have set
    ''' m_app, m_map, m_doc, m_activeview and m_mousecursor beforehand.
    ''' </summary>
    Public Function HMSCheckDataWk(ByVal apLayers As ApLayers, ByRef exMessage As String, Optional ByRef sFileName As String = "") As String

        Dim txtlogFile As StreamWriter = Nothing
        Dim fileStream As FileStream = Nothing
        Dim tStart As Long
        ' Start time in ticks, passed to the debug log entry written in the Finally block.
        tStart = DateTime.Now.Ticks
        Dim blnWasEditing As Boolean = False

        Try
            ' Records whether an edit session was already open, so that the exception path stops
            ' only a session that began during this run.
            If Not ApConfigWork.Editor Is Nothing Then blnWasEditing = (ApConfigWork.Editor.EditState = esriEditState.esriStateEditing)
            Dim c1, c2, c3, c4, c5 As Integer
            Dim strCount As String

            m_mousecursor.SetCursor(2)
            ' Status bar text shown for the whole run; the individual checks drive the status bar
            ' progressor separately.
            m_app.StatusBar.Message(0) = "Checking data for HMS consistency."

            'assume map name as project name
            Dim sPath As String = ApConfigWork.apProgMgr.pUtils.GetMxdPath(m_app)
            Dim sProjName As String = sPath
            Dim sMapName As String

            Try
                ' Guarantees exactly one trailing backslash before each append; for example "Proj"
                ' and map "Layers" become "Proj\Layers\".
                sProjName = IIf(Right(sProjName, 1) = "\", sProjName, sProjName & "\")
                sMapName = ApConfigWork.apProgMgr.GetElementName(m_map)
                sProjName = sProjName & sMapName
                sProjName = IIf(Right(sProjName, 1) = "\", sProjName, sProjName & "\")
                ' Creates the subfolder if it is missing, so the FileStream below can create the
                ' log inside it.
                ApConfigWork.MakeSureDirectoryPathExists(sProjName)
            Catch ex As Exception
                ' If getting the name or creating the folder fails, the folder path gets its
                ' trailing backslash and the map name is read from the program manager's map for
                ' the log header; no folder is created on this path.
                sProjName = IIf(Right(sProjName, 1) = "\", sProjName, sProjName & "\")
                sMapName = ApConfigWork.apProgMgr.pMap.Name

            End Try

            ' Log file name is fixed, so each run replaces the previous log for the same map.
            sFileName = sProjName & "SkelConstCheck.txt"

            ' The old log is deleted first. If deletion fails, Create still truncates it, so no text
            ' from a longer earlier log remains after the new content.
            Try
                Dim f As FileInfo = New FileInfo(sFileName)
                If f.Exists Then
                    f.Delete()
                End If
            Catch ex As Exception
            End Try

            ' FileMode.Create together with write access opens a new, empty file; the writer and
            ' the stream are both closed in Finally.
            fileStream = New FileStream(sFileName, FileMode.Create, FileAccess.Write)
            txtlogFile = New StreamWriter(fileStream)

            txtlogFile.WriteLine("HMS Consistency Checking Log")
            txtlogFile.WriteLine("----------------------------")
            txtlogFile.WriteLine("")
            txtlogFile.WriteLine("Project: " & sMapName)
            ' Only the date part of the current time is written here; the time follows on the next
            ' line.
            txtlogFile.WriteLine("File Creation Date: " & Date.Now.Date)
            ' "HH" is a 24-hour clock, so 14:05:09 is written as 14:05:09.
            txtlogFile.WriteLine("File Creation Time: " & Date.Now.ToString("HH:mm:ss"))

            ' Each check is wrapped in its own start and end lines, and all of them write into
            ' this one writer in sequence, so the log sections appear in the order of the calls.
            txtlogFile.WriteLine("")
            txtlogFile.WriteLine("Checking uniqueness of names ...")
            ' Uniqueness check; it rethrows on a runtime error instead of returning -1, so such an
            ' error ends the whole run in the Catch below.
            c1 = CheckSkelUnique(apLayers, txtlogFile)
            txtlogFile.WriteLine("End of checking uniqueness of names.")

            txtlogFile.WriteLine("")
            txtlogFile.WriteLine("Checking river containment...")
            ' River containment, returning the number of reach midpoints outside their drainage
            ' polygon plus basins without reaches, or -1.
            c2 = CheckSkelContainRiver(apLayers, txtlogFile)
            txtlogFile.WriteLine("End of checking river containment.")

            txtlogFile.WriteLine("")
            txtlogFile.WriteLine("Checking centroid...")
            ' Centroid check, returning the number of basins with zero, several or an outside
            ' centroid, or -1.
            c3 = CheckSkelContainCenter(apLayers, txtlogFile)
            txtlogFile.WriteLine("End of Checking centroid.")

            txtlogFile.WriteLine("")
            txtlogFile.WriteLine("Checking river's connectivity...")
            ' Connectivity of reaches through TO_NODE and FROM_NODE values and end-of-network
            ' project points, or -1.
            c4 = CheckSkelRiverConnect(apLayers, txtlogFile)
            txtlogFile.WriteLine("End of checking river's connectivity.")

            txtlogFile.WriteLine("")
            txtlogFile.WriteLine("Checking project points [VIP points]...")
            ' Endpoint pattern check for every project point against its TYPE, or -1.
            c5 = CheckSkelVIPRelevance(apLayers, txtlogFile)
            txtlogFile.WriteLine("End of checking project points [VIP points].")
            txtlogFile.WriteLine("")
            txtlogFile.WriteLine("")
            txtlogFile.WriteLine("Checking Finished: " & Date.Now.ToString("HH:mm:ss"))
            txtlogFile.WriteLine("")

            txtlogFile.WriteLine("")
            txtlogFile.WriteLine("CHECKING SUMMARY")
            txtlogFile.WriteLine("****************")
            txtlogFile.WriteLine("")
            ' Each count turns into one summary line: 0 means no problems, a negative value a
            ' runtime error, a positive one a total; Str puts a leading space before positives, so
            ' 3 is written as "total of  3 problems!".
            If c1 = 0 Then
                txtlogFile.WriteLine("Unique names         - no problems.")
            Else
                If c1 < 0 Then
                    strCount = "Unique names         - encounters a runtime error."
                Else
                    strCount = "Unique names         - total of " & Str(c1) & " problems!"
                End If
                txtlogFile.WriteLine(strCount)
            End If
            If c2 = 0 Then
                txtlogFile.WriteLine("River containment    - no problems.")
            Else
                If c2 < 0 Then
                    strCount = "River containment    - encounters a runtime error."
                Else
                    strCount = "River containment    - total of " & Str(c2) & " problems!"
                End If
                txtlogFile.WriteLine(strCount)
            End If
            If c3 = 0 Then
                txtlogFile.WriteLine("Center containment   - no problems.")
            Else
                If c3 < 0 Then
                    strCount = "Center containment   - encounters a runtime error."
                Else
                    strCount = "Center containment   - total of " & Str(c3) & " problems!"
                End If
                txtlogFile.WriteLine(strCount)
            End If
            If c4 = 0 Then
                txtlogFile.WriteLine("River connectivity   - no problems.")
            Else
                If c4 < 0 Then
                    strCount = "River connectivity   - encounters a runtime error."
                Else
                    strCount = "River connectivity   - total of " & Str(c4) & " problems!"
                End If
                txtlogFile.WriteLine(strCount)
            End If
            If c5 = 0 Then
                txtlogFile.WriteLine("VIP relevance        - no problems.")
            Else
                If c5 < 0 Then
                    strCount = "VIP relevance        - encounters a runtime error."
                Else
                    strCount = "VIP relevance        - total of " & Str(c5) & " problems!"
                End If
                txtlogFile.WriteLine(strCount)
            End If
            ' A runtime error in any check outranks found problems, so counts of 2 and -1 together
            ' give "Error occurred during data checking!".
            If c1 = 0 And c2 = 0 And c3 = 0 And c4 = 0 And c5 = 0 Then
                exMessage = "HMS check data is completed."
            ElseIf c1 < 0 Or c2 < 0 Or c3 < 0 Or c4 < 0 Or c5 < 0 Then
                exMessage = "Error occurred during data checking!"
            Else
                exMessage = "Data problem(s) found!"
            End If

        Catch ex As Exception

            ' On an exception, an edit session begun during the check is stopped without saving its
            ' edits.
            If Not blnWasEditing AndAlso ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ' StopOperation ends any open edit operation before StopEditing(False) closes the
                ' session.
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            ' The writer is still Nothing when the failure happened before the log file was
            ' opened, in which case the error goes only to exMessage.
            If Not txtlogFile Is Nothing Then
                txtlogFile.WriteLine(Me.GetType.ToString & ", " & ex.ToString)
            End If

            ' Only this path returns a value; on success the function's return value stays at its
            ' default and callers read exMessage.
            exMessage = ex.ToString
            Return exMessage

        Finally
            ' Runs on both paths, after the checks or after an exception, and redraws the map
            ' view.
            m_activeview.Refresh()

            ' The writer is flushed and closed before its underlying FileStream, so buffered log
            ' lines reach the file.
            If Not txtlogFile Is Nothing Then
                txtlogFile.Flush()
                txtlogFile.Close()
            End If
            If Not fileStream Is Nothing Then
                fileStream.Close()
            End If
            ' When the low bit of the debug level is set, an entry naming this method is written
            ' to the program log with the start ticks.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfig.Write2Log("HMSCheckDataWk. ", False, tStart, True, "")
            End If

        End Try
    End Function

    ''' <summary>
    ''' Runs five uniqueness checks through CheckUniqueID (River HYDROID and NAME, Subbasin HYDROID
    ''' and NAME, ProjectPoint NAME), logging the duplicates or errors of each, and returns how many
    ''' of the five checks failed, not how many values were duplicated.
    ''' </summary>
    Private Function CheckSkelUnique(ByVal apLayers As ApLayers, ByVal txtlogFile As System.IO.StreamWriter) As Integer

        Dim tStart As Long
        tStart = DateTime.Now.Ticks

        Dim fWorkspace As IFeatureWorkspace
        Dim iFeatureCursor As IFeatureCursor
        Dim eProgDialog As IStepProgressor
        Dim blnWasEditing As Boolean = False

        Try
            If Not ApConfigWork.Editor Is Nothing Then blnWasEditing = (ApConfigWork.Editor.EditState = esriEditState.esriStateEditing)
            Dim Cursor As IMouseCursor
            Dim i As Integer
            Dim strError As String
            Dim arList As ArrayList
            Dim strMsg As String

            Dim apField As ApField
            Dim apRiverFieldName As ApField
            Dim apRiverFieldHydroID As ApField
            Dim apSubbasinFieldName As ApField
            Dim apSubbasinFieldHydroID As ApField
            Dim pRiverApLayer As ApLayer
            Dim pSubbasinApLayer As ApLayer
            Dim pVIPApLayer As ApLayer
            Dim apVIPFieldName As ApField
            Dim pRiverFeatureClass As IFeatureClass
            Dim pSubbasinFeatureClass As IFeatureClass
            Dim pVIPFeatureClass As IFeatureClass
            Dim pFeatureLayer As IFeatureLayer
            Dim m_pFeatureLayer As IFeatureLayer
            Dim m_pVIPFeatureLayer As IFeatureLayer

            Cursor = New MouseCursor
            Cursor.SetCursor(2)

            Dim pRowCount As Integer
            pRowCount = 0
            ' Each layer is fetched by tag and its field indexes are refreshed against the actual
            ' feature class, so that the field names read below match that class.
            pRiverApLayer = apLayers.GetApLayerByTagName("River")
            m_pFeatureLayer = pRiverApLayer.pLayer
            pRiverFeatureClass = m_pFeatureLayer.FeatureClass
            pRiverApLayer.Fields.UpdateFieldsIndex(pRiverFeatureClass)
            apRiverFieldName = pRiverApLayer.Fields.GetApFieldByTagName("NAME")
            apRiverFieldHydroID = pRiverApLayer.Fields.GetApFieldByTagName("HYDROID")

            pSubbasinApLayer = apLayers.GetApLayerByTagName("Subbasin")
            pFeatureLayer = pSubbasinApLayer.pLayer
            pSubbasinFeatureClass = pFeatureLayer.FeatureClass
            pSubbasinApLayer.Fields.UpdateFieldsIndex(pSubbasinFeatureClass)
            apSubbasinFieldName = pSubbasinApLayer.Fields.GetApFieldByTagName("NAME")
            apSubbasinFieldHydroID = pSubbasinApLayer.Fields.GetApFieldByTagName("HYDROID")

            'project point
            pVIPApLayer = apLayers.GetApLayerByTagName("ProjectPoint")
            m_pVIPFeatureLayer = pVIPApLayer.pLayer
            pVIPFeatureClass = m_pVIPFeatureLayer.FeatureClass
            pVIPApLayer.Fields.UpdateFieldsIndex(pVIPFeatureClass)
            apVIPFieldName = pVIPApLayer.Fields.GetApFieldByTagName("NAME")

            'RIVER HYDROID
            'RIVER HYDROID
            'RIVER HYDROID
            'RIVER HYDROID
            'RIVER HYDROID
            pRowCount = 0
            ' The same text goes to the program manager's message output and to the log.
            strMsg = "  Checking River HydroID uniqueness:"
            ApConfigWork.apProgMgr.SetMsg(strMsg)
            txtlogFile.WriteLine(strMsg)
            arList = New ArrayList
            ' CheckUniqueID fills arList with each duplicated value once and returns 0 on a
            ' completed scan, -1 on a blank value or -2 on an exception, with the reason in
            ' strError.
            i = CheckUniqueID(pRiverFeatureClass, apRiverFieldHydroID.Name, arList, strError)
            If i = 0 Then
                If arList.Count = 0 Then
                    txtlogFile.WriteLine("  End of checking River HydroID uniqueness - all IDs are unique.")
                Else
                    ' A failing check adds 1 however many values it lists; three duplicated
                    ' HYDROIDs still add just one.
                    pRowCount = pRowCount + 1
                    strMsg = "  Duplicated River " & apRiverFieldHydroID.Name & ":"
                    txtlogFile.WriteLine(strMsg)
                    ' The loop reuses i, which is safe because its return code has already been
                    ' tested.
                    For i = 0 To arList.Count - 1
                        txtlogFile.WriteLine(arList(i))
                    Next i
                    txtlogFile.WriteLine("  End of checking River HydroID uniqueness - problem with listed HydroIDs.")
                End If
                txtlogFile.Flush()
            Else
                ' A blank value or a query error also counts as one failing check, and the reason
                ' is written in place of a list.
                pRowCount = pRowCount + 1
                txtlogFile.WriteLine(strError)
                txtlogFile.WriteLine("  End of checking River HydroID uniqueness - problem(s) found.")
                txtlogFile.Flush()
            End If

            'RIVER NAME
            'RIVER NAME
            'RIVER NAME
            'RIVER NAME
            'RIVER NAME
            strMsg = "  Checking River Name uniqueness:"
            ApConfigWork.apProgMgr.SetMsg(strMsg)
            txtlogFile.WriteLine(strMsg)
            arList = New ArrayList
            ' The same procedure is repeated on the River NAME field; the field names logged and
            ' queried come from the resolved field specifications.
            i = CheckUniqueID(pRiverFeatureClass, apRiverFieldName.Name, arList, strError)
            If i = 0 Then
                If arList.Count = 0 Then
                    txtlogFile.WriteLine("  End of checking River Name uniqueness - all Names are unique.")
                    txtlogFile.Flush()
                Else
                    pRowCount = pRowCount + 1
                    strMsg = "    Duplicated River Name: "
                    txtlogFile.WriteLine(strMsg)
                    For i = 0 To arList.Count - 1
                        txtlogFile.WriteLine("    " & arList.Item(i))
                    Next i
                    txtlogFile.WriteLine("  End of checking River Name uniqueness - problem with listed Names.")
                    txtlogFile.Flush()
                End If
            Else
                'check river name error
                pRowCount = pRowCount + 1
                txtlogFile.WriteLine("  " & strError)
                txtlogFile.Flush()
            End If

            'SUBBASIN HydroID
            'SUBBASIN HydroID
            'SUBBASIN HydroID
            'SUBBASIN HydroID

            strMsg = "  Checking Drainage Area HydroID uniqueness:"
            ApConfigWork.apProgMgr.SetMsg(strMsg)
            txtlogFile.WriteLine(strMsg)
            arList = New ArrayList
            ' Drainage Area in the log text refers to the Subbasin layer resolved above.
            i = CheckUniqueID(pSubbasinFeatureClass, apSubbasinFieldHydroID.Name, arList, strError)
            If i = 0 Then
                If arList.Count = 0 Then
                    txtlogFile.WriteLine("  End of checking Drainage Area HydroID uniqueness - all IDs are unique.")
                Else
                    pRowCount = pRowCount + 1
                    strMsg = "    Duplicated Drainage Area HydroID: "
                    txtlogFile.WriteLine(strMsg)
                    For i = 0 To arList.Count - 1
                        txtlogFile.WriteLine("    " & arList.Item(i))
                    Next i
                    txtlogFile.WriteLine("  End of checking Drainage Area HydroID uniqueness - problem with listed HydroIDs.")
                    txtlogFile.Flush()
                End If
            Else
                'check subbasin hydroid error
                pRowCount = pRowCount + 1
                txtlogFile.WriteLine("    " & strError)
                txtlogFile.Flush()
            End If

            'SUBBASIN NAME
            'SUBBASIN NAME
            'SUBBASIN NAME
            'SUBBASIN NAME
            strMsg = "  Checking Drainage Area Name uniqueness:"
            ApConfigWork.apProgMgr.SetMsg(strMsg)
            txtlogFile.WriteLine(strMsg)
            arList = New ArrayList
            ' Subbasin names are checked the same way as the IDs above.
            i = CheckUniqueID(pSubbasinFeatureClass, apSubbasinFieldName.Name, arList, strError)
            If i = 0 Then
                If arList.Count = 0 Then
                    txtlogFile.WriteLine("  End of checking Drainage Area Name uniqueness - all Names are unique.")
                Else
                    pRowCount = pRowCount + 1
                    strMsg = "    Duplicated Drainage Area Name: "
                    txtlogFile.WriteLine(strMsg)
                    For i = 0 To arList.Count - 1
                        txtlogFile.WriteLine("    " & arList.Item(i))
                    Next i
                    txtlogFile.WriteLine("  End of checking Drainage Area Name uniqueness - problem with listed Names.")
                    txtlogFile.Flush()
                End If
            Else
                'check subbasin name error
                pRowCount = pRowCount + 1
                txtlogFile.WriteLine(strError)
                txtlogFile.Flush()
            End If

            strMsg = "  Checking VIP Name uniqueness:"
            ApConfigWork.apProgMgr.SetMsg(strMsg)
            txtlogFile.WriteLine(strMsg)
            arList = New ArrayList
            ' For project points only names are checked; their HYDROID is not tested for
            ' uniqueness.
            i = CheckUniqueID(pVIPFeatureClass, apVIPFieldName.Name, arList, strError)
            If i = 0 Then
                If arList.Count = 0 Then
                    txtlogFile.WriteLine("  End of checking VIP Name uniqueness - all Names are unique.")
                Else
                    pRowCount = pRowCount + 1
                    strMsg = "    Duplicated VIP Name: "
                    txtlogFile.WriteLine(strMsg)
                    For i = 0 To arList.Count - 1
                        txtlogFile.WriteLine("    " & arList.Item(i))
                    Next i
                    txtlogFile.WriteLine("  End of checking VIP Name uniqueness - problem with listed Names.")
                    txtlogFile.Flush()
                End If
            Else
                'check VIP name (project point) error
                pRowCount = pRowCount + 1
                txtlogFile.WriteLine(strError)
                txtlogFile.Flush()
            End If

            ' Result is between 0 and 5, one for each failing check.
            Return pRowCount

        Catch ex As Exception
            ' Runtime errors are passed up, so HMSCheckDataWk's handler writes them to the log and
            ' returns the exception text.
            Throw ex
        Finally

            If Not eProgDialog Is Nothing Then
                eProgDialog.Hide()
            End If
            'stop editing (only an edit session begun during the check)
            If Not ApConfigWork.Editor Is Nothing Then
                ' Only an edit session opened during the check is closed, and its edits are
                ' discarded; an existing session is left open.
                If Not blnWasEditing AndAlso ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                    ApConfigWork.Editor.StopOperation("")
                    ApConfigWork.Editor.StopEditing(False)
                End If
            End If
            m_activeview.Refresh()

            If Not iFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(iFeatureCursor)
                iFeatureCursor = Nothing
            End If
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfig.Write2Log("CheckSkelUnique. ", False, tStart, True, "")
            End If
        End Try
    End Function

    ''' <summary>
    ''' For every subbasin polygon, counts the centroids whose DRAINID matches the subbasin's
    ''' HYDROID and requires exactly one that lies inside the polygon; it returns the number of
    ''' failing basins, -1 on a runtime error, and rethrows a user cancel.
    ''' </summary>
    Public Function CheckSkelContainCenter(ByVal apLayers As ApLayers, ByVal txtlogFile As System.IO.StreamWriter) As Integer

        Dim tStart As Long
        tStart = DateTime.Now.Ticks

        Dim pFeatureCursor1 As IFeatureCursor
        Dim pProgressBar As IStepProgressor

        Try
            Dim Cursor As IMouseCursor
            Dim lCount As Integer
            Dim lError As Integer
            Dim lDrainID As Integer
            Dim strMsg As String
            Dim lSum As Long
            Dim lNumBasin As Long

            Dim pApLayer As ApLayer
            Dim pApLayer1 As ApLayer
            Dim pApField As ApField
            Dim pFeatureClass As IFeatureClass
            Dim pFeatureClass1 As IFeatureClass
            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureLayer1 As IFeatureLayer
            Dim pFeatureCursor As IFeatureCursor
            Dim pFeature As IFeature
            Dim pFeature1 As IFeature
            Dim pPolygon As IPolygon
            Dim pPoint As IPoint
            Dim pRelationalOp As IRelationalOperator
            Dim pQueryFilter As IQueryFilter
            Dim pRow As IRow
            Dim pCount As Integer
            Dim pStatusbar As IStatusBar
            Dim pTrackCancel As ITrackCancel

            lError = 0
            Cursor = New MouseCursor
            Cursor.SetCursor(2)

            lError = 0

            ' Field indexes are refreshed against each feature class before HYDROID's index is
            ' used in the loop.
            pApLayer = apLayers.GetApLayerByTagName("Centroid")
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)

            pApLayer1 = apLayers.GetApLayerByTagName("Subbasin")
            pFeatureLayer1 = pApLayer1.pLayer
            pFeatureClass1 = pFeatureLayer1.FeatureClass
            pApLayer1.Fields.UpdateFieldsIndex(pFeatureClass1)
            pApField = pApLayer1.Fields.GetApFieldByTagName("HYDROID")

            ' The loop runs only with two or more subbasins, so with zero or one the check returns
            ' 0 without testing anything.
            lNumBasin = pFeatureClass1.FeatureCount(Nothing)
            If lNumBasin > 1 Then
                pStatusbar = ApConfigWork.pApp.StatusBar
                ' Status bar progressor, stepped once per subbasin from 0 up to the subbasin count
                ' and hidden in Finally.
                pProgressBar = pStatusbar.ProgressBar
                pProgressBar.Show()
                pProgressBar.MaxRange = (lNumBasin)
                pProgressBar.MinRange = 0
                pProgressBar.Message = "Defining meteorological model."
                pProgressBar.StepValue = 1
                pProgressBar.Position = 0

                ' Continue is polled once per subbasin; when it reports false, an exception with a
                ' fixed text is thrown, and the outer handler matches that exact text to rethrow
                ' rather than return -1.
                pTrackCancel = New CancelTracker
                pFeatureCursor1 = pFeatureClass1.Search(Nothing, False)
                pFeature1 = pFeatureCursor1.NextFeature
                pQueryFilter = New QueryFilter
                Do Until pFeature1 Is Nothing
                    lCount = lCount + 1
                    'check if interupted / canceled
                    If Not pTrackCancel.Continue Then
                        Dim sRunErr As String = "Operation cancelled by the user!"
                        Dim exc As ApplicationException = New ApplicationException(sRunErr)
                        Throw exc
                    End If

                    Try
                        ' Reading HYDROID can fail on a missing value; the basin's OID is logged
                        ' and the exception is rethrown, so the whole check returns -1.
                        lDrainID = pFeature1.Value(pApField.index)
                    Catch ex As Exception
                        strMsg = "    Drainage Area (oid=" & pFeature1.OID & ") does not have a HYDROID value."
                        txtlogFile.WriteLine(strMsg)
                        ApConfigWork.apProgMgr.SetMsg(strMsg)
                        Throw ex
                    End Try

                    ' The filter selects centroids by literal field name, for example HYDROID 12
                    ' gives "DRAINID=12"; the filter object is reused for every basin.
                    pQueryFilter.WhereClause = "DRAINID=" & lDrainID
                    lSum = pFeatureClass.FeatureCount(pQueryFilter)

                    ' Zero or more than one matching centroid adds one problem for the basin, and
                    ' its position is not tested.
                    If lSum = 0 Then
                        strMsg = " End of checking basin ID: " & lDrainID & " - PROBLEM: no matching centroids. "
                        txtlogFile.WriteLine(strMsg)
                        lError = lError + 1
                    ElseIf lSum > 1 Then
                        strMsg = " End of checking basin ID: " & lDrainID & " - PROBLEM: too many centroids. "
                        txtlogFile.WriteLine(strMsg)
                        lError = lError + 1
                    Else
                        ' ShapeCopy yields an independent polygon, whose relational operator tests
                        ' each matched centroid point.
                        pPolygon = pFeature1.ShapeCopy
                        pRelationalOp = pPolygon
                        pFeatureCursor = pFeatureClass.Search(pQueryFilter, False)
                        pFeature = pFeatureCursor.NextFeature
                        ' Only basins with exactly one match get here, so this loop visits one
                        ' centroid and each basin adds at most 1 to the count.
                        Do Until pFeature Is Nothing
                            pPoint = pFeature.ShapeCopy
                            If Not pRelationalOp.Contains(pPoint) Then
                                lError = lError + 1
                                strMsg = " Checking basin ID: " & lDrainID & _
                                " - PROBLEM: centroid (oid=" & pFeature.OID & ",DrainID=" & _
                                lDrainID & " is not contained by the watershed."
                                txtlogFile.WriteLine(strMsg)
                            End If
                            pFeature = pFeatureCursor.NextFeature
                        Loop
                        ' The inner cursor is released at once for each basin, so only the outer
                        ' cursor remains for Finally.
                        Marshal.ReleaseComObject(pFeatureCursor)
                        pFeatureCursor = Nothing
                    End If
                    ' The counter text shows the basin position, for example "(3 of 10)", and Step
                    ' advances the bar by its step value of 1.
                    pProgressBar.Message = "Basin Contains Centoid (" & lCount & " of " & lNumBasin & ")"
                    pProgressBar.Step()
                    pFeature1 = pFeatureCursor1.NextFeature()
                Loop
            End If

            Return lError
        Catch ex As Exception
            ' The cancel is recognized by its exact message text; it is rethrown so that the run
            ' stops instead of reporting -1.
            If ex.Message = "Operation cancelled by the user!" Then
                Throw ex
            End If
            ' Other errors are written to the log with the class name and reported as -1, which
            ' the summary shows as a runtime error.
            If Not txtlogFile Is Nothing Then
                txtlogFile.WriteLine(Me.GetType.ToString & ", " & ex.ToString)
            End If
            Return -1
        Finally
            ' The outer subbasin cursor is released on every path, including after a cancel.
            If Not pFeatureCursor1 Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor1)
                pFeatureCursor1 = Nothing
            End If
            If Not pProgressBar Is Nothing Then
                pProgressBar.Hide()
            End If

            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfig.Write2Log("CheckSkelContainCenter. ", False, tStart, True, "")
            End If
        End Try
    End Function

    ''' <summary>
    ''' For every subbasin, finds the river reaches whose DRAINID matches its HYDROID, reports a
    ''' basin with no reaches, and tests each reach's midpoint for containment in the basin polygon;
    ''' it returns the problem count, -1 on a runtime error, and rethrows a user cancel.
    ''' </summary>
    Public Function CheckSkelContainRiver(ByVal apLayers As ApLayers, ByVal txtlogFile As System.IO.StreamWriter) As Integer

        Dim tStart As Long
        tStart = DateTime.Now.Ticks

        Dim pFeatureCursor1 As IFeatureCursor
        Dim pProgressBar As IStepProgressor

        Try
            Dim Cursor As IMouseCursor
            Dim lCount As Integer
            Dim lError As Integer
            Dim lDrainID As Integer
            Dim strMsg As String
            Dim lSum As Long
            Dim lNumBasin As Long
            Dim lReachID As Long
            Dim pPoint1 As IPoint
            Dim pPolyline As IPolyline

            Dim pApLayer As ApLayer
            Dim pApLayer1 As ApLayer
            Dim pApField As ApField
            Dim pApField1 As ApField
            Dim pFeatureClass As IFeatureClass
            Dim pFeatureClass1 As IFeatureClass
            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureLayer1 As IFeatureLayer
            Dim pFeatureCursor As IFeatureCursor
            Dim pFeature As IFeature
            Dim pFeature1 As IFeature
            Dim pPolygon As IPolygon
            Dim pPoint As IPoint
            Dim pRelationalOp As IRelationalOperator
            Dim pQueryFilter As IQueryFilter
            Dim pRow As IRow
            Dim pCount As Integer
            Dim pStatusbar As IStatusBar
            Dim pTrackCancel As ITrackCancel

            lError = 0
            Cursor = New MouseCursor
            Cursor.SetCursor(2)

            lError = 0

            'reach
            pApLayer = apLayers.GetApLayerByTagName("River")
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            ' River DRAINID and HYDROID specifications are looked up here, but the basin ID used
            ' in the loop comes from the subbasin field fetched below.
            pApField = pApLayer.Fields.GetApFieldByTagName("DRAINID")
            pApField1 = pApLayer.Fields.GetApFieldByTagName("HYDROID")

            pApLayer1 = apLayers.GetApLayerByTagName("Subbasin")
            pFeatureLayer1 = pApLayer1.pLayer
            pFeatureClass1 = pFeatureLayer1.FeatureClass
            pApLayer1.Fields.UpdateFieldsIndex(pFeatureClass1)

            ' This reassignment to the subbasin's HYDROID field is the one whose index is read for
            ' each polygon.
            pApField1 = pApLayer1.Fields.GetApFieldByTagName("HYDROID")
            lNumBasin = pFeatureClass1.FeatureCount(Nothing)
            ' As in the centroid check, nothing is tested unless there are at least two subbasins.
            If lNumBasin > 1 Then
                pStatusbar = ApConfigWork.pApp.StatusBar
                pProgressBar = pStatusbar.ProgressBar
                pProgressBar.Show()
                pProgressBar.MaxRange = (lNumBasin)
                pProgressBar.MinRange = 0
                pProgressBar.Message = "Chekc Basin Contains River."
                pProgressBar.StepValue = 1
                pProgressBar.Position = 0

                pTrackCancel = New CancelTracker
                ' Outer cursor over all subbasins, non-recycling, released in Finally.
                pFeatureCursor1 = pFeatureClass1.Search(Nothing, False)
                pFeature1 = pFeatureCursor1.NextFeature
                pQueryFilter = New QueryFilter
                Do Until pFeature1 Is Nothing
                    lCount = lCount + 1
                    'check if interupted / canceled
                    If Not pTrackCancel.Continue Then
                        Dim sRunErr As String = "Operation cancelled by the user!"
                        Dim exc As ApplicationException = New ApplicationException(sRunErr)
                        Throw exc
                    End If

                    Try
                        ' A missing HYDROID is logged with the polygon's OID and rethrown, which
                        ' ends the check with -1.
                        lDrainID = pFeature1.Value(pApField1.index)
                    Catch ex As Exception
                        strMsg = "    Drainage Area (oid=" & pFeature1.OID & ") does not have a HYDROID value."
                        txtlogFile.WriteLine(strMsg)
                        ApConfigWork.apProgMgr.SetMsg(strMsg)
                        Throw ex
                    End Try

                    ' Matches reaches by the literal DRAINID field, for example basin 5 gives
                    ' "DRAINID=5".
                    pQueryFilter.WhereClause = "DRAINID=" & lDrainID
                    lSum = pFeatureClass.FeatureCount(pQueryFilter)

                    ' A basin without any matching reach counts as one problem.
                    If lSum = 0 Then
                        strMsg = " End of checking basin ID: " & lDrainID & " - PROBLEM: no matching river segments. "
                        txtlogFile.WriteLine(strMsg)
                        lError = lError + 1
                    Else
                        pPolygon = pFeature1.ShapeCopy
                        pRelationalOp = pPolygon
                        pFeatureCursor = pFeatureClass.Search(pQueryFilter, False)
                        pFeature = pFeatureCursor.NextFeature
                        Do Until pFeature Is Nothing
                            ' ShapeCopy gives each reach's own geometry, which is used only to
                            ' derive its midpoint.
                            pPolyline = pFeature.ShapeCopy

                            'make sure the river segment is inside the basin.
                            pPoint1 = New Point
                            ' The point lies halfway along the reach as a ratio of its length, so
                            ' a 240-unit reach is tested at 120; only that point must lie inside,
                            ' not the whole line.
                            pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPoint1)
                            If Not pRelationalOp.Contains(pPoint1) Then
                                ' Each reach whose midpoint falls outside adds one problem, so a
                                ' basin with three stray reaches adds three.
                                lError = lError + 1
                                strMsg = " Checking basin ID: " & lDrainID & _
                                " - PROBLEM: river (oid=" & pFeature.OID & ",DrainID=" & _
                                lDrainID & " is not contained by the watershed."
                                txtlogFile.WriteLine(strMsg)
                            End If
                            pFeature = pFeatureCursor.NextFeature
                        Loop
                        ' The per-basin reach cursor is released before moving to the next
                        ' polygon.
                        Marshal.ReleaseComObject(pFeatureCursor)
                        pFeatureCursor = Nothing
                    End If
                    pProgressBar.Message = "Basin Contains River (" & lCount & " of " & lNumBasin & ")"
                    pProgressBar.Step()
                    pFeature1 = pFeatureCursor1.NextFeature()
                Loop
            End If
            ' Total of basins without reaches plus reaches lying outside their basin.
            Return lError
        Catch ex As Exception
            ' A user cancel is rethrown by its exact text; any other error is logged and reported
            ' as -1.
            If ex.Message = "Operation cancelled by the user!" Then
                Throw ex
            End If
            If Not txtlogFile Is Nothing Then
                txtlogFile.WriteLine(Me.GetType.ToString & ", " & ex.ToString)
            End If
            Return -1
        Finally
            If Not pFeatureCursor1 Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor1)
                pFeatureCursor1 = Nothing
            End If
            If Not pProgressBar Is Nothing Then
                pProgressBar.Hide()
            End If

            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfig.Write2Log("CheckSkelContainRiver. ", False, tStart, True, "")
            End If
        End Try
    End Function

    ''' <summary>
    ''' Follows each river reach downstream through TO_NODE and FROM_NODE: a reach with no successor
    ''' must end at a project point of TYPE 0, and a reach with several successors is reported as a
    ''' split; it returns the problem count, -1 on a runtime error, and rethrows a user cancel.
    ''' </summary>
    Public Function CheckSkelRiverConnect(ByVal apLayers As ApLayers, ByVal txtlogFile As System.IO.StreamWriter) As Integer

        Dim tStart As Long
        tStart = DateTime.Now.Ticks

        Dim sMsgError As String
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeatureCursor1 As IFeatureCursor
        Dim pProgressBar As IStepProgressor

        Try
            Dim Cursor As IMouseCursor
            Dim lCount As Integer
            Dim lError As Integer
            Dim lToNode As Integer
            Dim strMsg As String
            Dim lSum As Long
            Dim lNumReach As Long
            Dim lFromNode As Integer
            Dim lSearchTolerance As Double
            Dim pPoint As IPoint
            Dim pGeometry As IGeometry
            Dim pPolyline As IPolyline
            Dim pPoint1 As IPoint
            Dim pSpatialFilter As ISpatialFilter
            Dim pRelationalOp As IRelationalOperator
            Dim pTopoOp As ITopologicalOperator
            Dim pFeature As IFeature
            Dim pReaches As dCollection
            Dim pReachRow As IRow
            Dim pValue As Object
            Dim pFields As IFields
            Dim pField As IField
            Dim pQueryFilter As IQueryFilter
            Dim pStatusbar As IStatusBar
            Dim pTrackCancel As ITrackCancel

            Dim pApLayer As ApLayer
            Dim pFeatureClass As IFeatureClass
            Dim pFeature1 As IFeature
            Dim pApField As ApField
            Dim pApField1 As ApField
            Dim pApFieldType As ApField
            Dim pCount As Integer
            Dim pApLayer1 As ApLayer
            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureClass1 As IFeatureClass
            Dim pFeatureLayer1 As IFeatureLayer


            ' The document's search tolerance sets the size of the buffer used to find a project
            ' point at a reach's downstream end.
            lSearchTolerance = m_doc.SearchTolerance
            lError = 0
            Cursor = New MouseCursor
            Cursor.SetCursor(2)

            lError = 0
            pApLayer = apLayers.GetApLayerByTagName("River")
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            ' TO_NODE is looked up by tag first, then by the field name TO_NODE, then by TONODE.
            pApField = pApLayer.Fields.GetApFieldByTagName("TO_NODE")
            If pApField Is Nothing Then pApField = pApLayer.Fields.GetApFieldByName("TO_NODE")
            If pApField Is Nothing Then pApField = pApLayer.Fields.GetApFieldByName("TONODE")
            pApField1 = pApLayer.Fields.GetApFieldByTagName("HYDROID")

            pApLayer1 = apLayers.GetApLayerByTagName("ProjectPoint")
            pFeatureLayer1 = pApLayer1.pLayer
            pFeatureClass1 = pFeatureLayer1.FeatureClass
            ' The ProjectPoint feature class is what the spatial search below runs against.
            pApLayer1.Fields.UpdateFieldsIndex(pFeatureClass1)
            pApFieldType = pApLayer1.Fields.GetApFieldByTagName("HYDROID")

            lNumReach = pFeatureClass.FeatureCount(Nothing)
            ' The loop runs only with two or more reaches, so a single-reach river returns 0
            ' unchecked.
            If lNumReach > 1 Then
                pStatusbar = ApConfigWork.pApp.StatusBar
                pProgressBar = pStatusbar.ProgressBar
                pProgressBar.Show()
                pProgressBar.MaxRange = (lNumReach)
                pProgressBar.MinRange = 0
                pProgressBar.Message = "Check river connectivity."
                pProgressBar.StepValue = 1
                pProgressBar.Position = 0

                pTrackCancel = New CancelTracker
                ' Outer cursor over every reach, released in Finally along with any open point
                ' cursor.
                pFeatureCursor = pFeatureClass.Search(Nothing, False)
                pFeature = pFeatureCursor.NextFeature
                pQueryFilter = New QueryFilter
                Do Until pFeature Is Nothing
                    lCount = lCount + 1
                    'check if interupted / canceled
                    If Not pTrackCancel.Continue Then
                        sMsgError = "Operation cancelled by the user!"
                        Dim exc As ApplicationException = New ApplicationException(sMsgError)
                        Throw exc
                    End If
                    ' Concatenating with an empty string turns the field value into text, so a
                    ' blank TO_NODE can be detected before conversion.
                    Dim s As String = "" & pFeature.Value(pApField.index)
                    ' After a blank TO_NODE, the FROM_NODE query below is skipped and the reach
                    ' adds no further problem.
                    If s = "" Then
                        strMsg = "  Checking River Connectivity: river oid=" & pFeature.OID & _
                        "TO_NODE field has blank value."
                        txtlogFile.WriteLine(strMsg)
                        lError = lError + 1
                        lSum = 1
                    Else
                        ' CInt raises an exception for non-numeric text, which ends the check with
                        ' -1.
                        lToNode = CInt(s)
                        ' Counts the downstream successors, for example TO_NODE 7 counts reaches
                        ' whose FROM_NODE is 7.
                        pQueryFilter.WhereClause = "FROM_NODE=" & lToNode
                        lSum = pFeatureClass.FeatureCount(pQueryFilter)
                    End If
                    ' No successor means the reach ends the network, so a project point is looked
                    ' for at its end point.
                    If lSum = 0 Then
                        pPolyline = pFeature.ShapeCopy  'new reach's geometry from pfeature
                        pPoint = New Point
                        ' QueryToPoint fills the reach's downstream end point into the new point.
                        pPolyline.QueryToPoint(pPoint)
                        pSpatialFilter = New SpatialFilter
                        ' With a positive tolerance the end point is buffered into a polygon of
                        ' that radius; otherwise the bare point must intersect a project point
                        ' exactly.
                        If lSearchTolerance > 0 Then
                            pTopoOp = pPoint
                            pGeometry = pTopoOp.Buffer(lSearchTolerance)
                        Else
                            pGeometry = pPoint
                        End If
                        pSpatialFilter.Geometry = pGeometry
                        pSpatialFilter.GeometryField = pFeatureClass1.ShapeFieldName
                        pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                        ' Only the first project point the search returns is examined, even when
                        ' several lie within the buffer.
                        pFeatureCursor1 = pFeatureClass1.Search(pSpatialFilter, False)
                        pFeature1 = pFeatureCursor1.NextFeature
                        ' No project point at the end of a terminal reach counts as missing
                        ' connectivity.
                        If pFeature1 Is Nothing Then  ' if there is no any point 
                            lError = lError + 1
                            strMsg = "End of checking river: oid=" & _
                            pFeature.OID & " - PROBLEM: connectivity missing."
                            txtlogFile.WriteLine(strMsg)
                            ApConfigWork.apProgMgr.SetMsg(strMsg)

                        Else
                            Dim lProject As Integer
                            ' TYPE is read by literal name; only 0 is accepted at a network end,
                            ' and any other value is a problem logged with the found type.
                            lProject = ApConfigWork.apProgMgr.pUtils.GetValue(pFeature1, "TYPE")

                            If lProject <> 0 Then
                                lError = lError + 1
                                strMsg = "End of checking river: oid=" & _
                                pFeature.OID & " - PROBLEM: connectivity missing. Project Point Found with Type=" & lProject
                                txtlogFile.WriteLine(strMsg)
                                ApConfigWork.apProgMgr.SetMsg(strMsg)
                            End If

                        End If
                        ' The point cursor is released for every terminal reach so that no cursor
                        ' is carried into the next one.
                        If Not pFeatureCursor1 Is Nothing Then
                            Marshal.ReleaseComObject(pFeatureCursor1)
                            pFeatureCursor1 = Nothing
                        End If
                    ElseIf lSum > 1 Then
                        lError = lError + 1
                        strMsg = "End of checking river: oid=" & _
                        pFeature.OID & " - Warning: down stream split found."
                        txtlogFile.WriteLine(strMsg)
                        ApConfigWork.apProgMgr.SetMsg(strMsg)
                    End If
                    ' Progress text shows the reach position against the total reach count.
                    pProgressBar.Message = "Checking River Connectivity (" & lCount & " of " & lNumReach & ")"
                    pProgressBar.Step()
                    pFeature = pFeatureCursor.NextFeature()
                Loop
            End If
            ' One reaches with exactly one successor, or with a blank TO_NODE already counted, add
            ' nothing more here.
            Return lError

        Catch ex As Exception

            ' The cancel text is rethrown; any other error is logged with the class name and gives
            ' -1.
            If ex.Message = "Operation cancelled by the user!" Then
                Throw ex
            End If
            If Not txtlogFile Is Nothing Then
                txtlogFile.WriteLine(Me.GetType.ToString & ", " & ex.ToString)
            End If
            sMsgError = "Problem running: CheckSchelRiverConnect, " & ex.ToString
            Return -1

        Finally
            ' Both cursors are released on every path, whichever of them was still open.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If Not pFeatureCursor1 Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor1)
                pFeatureCursor1 = Nothing
            End If
            If Not pProgressBar Is Nothing Then
                pProgressBar.Hide()
            End If

            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfig.Write2Log("CheckSkelRiverConnect. ", False, tStart, True, "")
            End If
        End Try
    End Function

    ''' <summary>
    ''' For every project point, finds the river reaches within the search tolerance and counts how
    ''' many start and how many end there, then judges that pattern against the point's TYPE (0
    ''' outlet, 1 inlet, 2 to 4 split or boundary); it returns the problem count, -1 on a runtime
    ''' error, and rethrows a user cancel.
    ''' </summary>
    Public Function CheckSkelVIPRelevance(ByVal apLayers As ApLayers, ByVal txtlogFile As System.IO.StreamWriter) As Integer

        Dim tStart As Long
        tStart = DateTime.Now.Ticks

        Dim sMsgError As String
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeatureCursor1 As IFeatureCursor
        Dim pProgressBar As IStepProgressor

        Try
            Dim Cursor As IMouseCursor
            Dim lCount As Integer
            Dim lError As Integer
            Dim lVIPType As Integer
            Dim strMsg As String
            Dim lSearchTolerance As Double
            Dim pPoint1, pPoint2, pPoint As IPoint
            Dim pGeometry As IGeometry
            Dim pPolyline As IPolyline
            Dim pSpatialFilter As ISpatialFilter
            Dim pTopoOp As ITopologicalOperator
            Dim pRelationalOp As IRelationalOperator
            Dim pFeature As IFeature
            Dim pReaches As dCollection
            Dim pReachRow As IRow
            Dim pValue As Object
            Dim pFields As IFields
            Dim pField As IField
            Dim pQueryFilter As IQueryFilter
            Dim pStatusbar As IStatusBar
            Dim pTrackCancel As ITrackCancel

            Dim pApLayer As ApLayer
            Dim pFeatureClass As IFeatureClass
            Dim pFeature1 As IFeature
            Dim pApField As ApField
            Dim pApField1 As ApField
            Dim pApFieldType As ApField

            Dim pCount, pNumFeatureFrom, pNumFeatureTo, pNumFeaturetotal As Integer
            Dim lSum As Integer
            Dim pApLayer1 As ApLayer
            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureClass1 As IFeatureClass
            Dim pFeatureLayer1 As IFeatureLayer
            Dim bDead As Boolean

            lError = 0
            Cursor = New MouseCursor
            Cursor.SetCursor(2)

            lError = 0
            pApLayer = apLayers.GetApLayerByTagName("River")
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)

            pApLayer1 = apLayers.GetApLayerByTagName("ProjectPoint")
            pFeatureLayer1 = pApLayer1.pLayer
            pFeatureClass1 = pFeatureLayer1.FeatureClass
            pApLayer1.Fields.UpdateFieldsIndex(pFeatureClass1)
            ' TYPE is found by tag, NAME by its literal field name; a missing TYPE field leaves
            ' pApFieldType as Nothing, which is handled in the inner Catch.
            pApFieldType = pApLayer1.Fields.GetApFieldByTagName("TYPE")
            pApField1 = pApLayer1.Fields.GetApFieldByName("NAME")
            ' The check runs when the River class has at least one feature, and the progress range
            ' is set from that river count.
            pNumFeaturetotal = pFeatureClass.FeatureCount(Nothing)
            lSearchTolerance = m_doc.SearchTolerance
            If pNumFeaturetotal > 0 Then
                pStatusbar = ApConfigWork.pApp.StatusBar
                pProgressBar = pStatusbar.ProgressBar
                pProgressBar.Show()
                pProgressBar.MaxRange = (pNumFeaturetotal)
                pProgressBar.MinRange = 0
                pProgressBar.Message = "Check VIP relevance."
                pProgressBar.StepValue = 1
                pProgressBar.Position = 0

                pTrackCancel = New CancelTracker
                ' The loop walks the project points, not the reaches.
                pFeatureCursor = pFeatureClass1.Search(Nothing, False)
                pFeature = pFeatureCursor.NextFeature
                pQueryFilter = New QueryFilter
                Do Until pFeature Is Nothing
                    lCount = lCount + 1
                    'check if interupted / canceled
                    If Not pTrackCancel.Continue Then
                        sMsgError = "Operation cancelled by the user!"
                        Dim exc As ApplicationException = New ApplicationException(sMsgError)
                        Throw exc
                    End If

                    pPoint = pFeature.ShapeCopy
                    'get VIP Name
                    Dim sName As String = "" & pFeature.Value(pApField1.index)
                    txtlogFile.WriteLine("  Checking VIP Point: " & sName & _
                        " x=" & pPoint.X & ", y=" & pPoint.Y)

                    ' The search area is the point buffered by the search tolerance when the
                    ' tolerance is positive, otherwise the point itself.
                    pSpatialFilter = New SpatialFilter
                    If lSearchTolerance > 0 Then
                        pTopoOp = pPoint
                        pGeometry = pTopoOp.Buffer(lSearchTolerance)
                    Else
                        pGeometry = pPoint
                    End If
                    pSpatialFilter.Geometry = pGeometry
                    pSpatialFilter.GeometryField = pFeatureClass.ShapeFieldName
                    pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                    ' A point that touches no river within the search area is a problem and gets
                    ' no TYPE test.
                    lSum = pFeatureClass.FeatureCount(pSpatialFilter)
                    If lSum = 0 Then
                        lError = lError + 1
                        strMsg = "  End of checking point: name=" & sName & _
                                " oid=" & pFeature.OID & " - PROBLEM: no river under the point."
                        txtlogFile.WriteLine(strMsg)
                        ApConfigWork.apProgMgr.SetMsg(strMsg)
                    Else
                        Try
                            ' Reading TYPE fails when its field is missing or the value cannot
                            ' become an Integer; both cases go to the inner Catch.
                            lVIPType = pFeature.Value(pApFieldType.index)
                            ' The same search geometry is used to decide which reach endpoints
                            ' count as being at the point.
                            pRelationalOp = pGeometry
                            pFeatureCursor1 = pFeatureClass.Search(pSpatialFilter, False)
                            pNumFeatureFrom = 0
                            pNumFeatureTo = 0
                            pCount = 0
                            pFeature1 = pFeatureCursor1.NextFeature
                            Do Until pFeature1 Is Nothing
                                pPolyline = pFeature1.ShapeCopy
                                pPoint1 = New Point
                                pPoint2 = New Point
                                ' Each reach that intersects the search area has its start and end
                                ' points taken as candidates.
                                pPolyline.QueryFromPoint(pPoint1)
                                pPolyline.QueryToPoint(pPoint2)

                                ' An endpoint that is not disjoint from the search area counts, so
                                ' with a 5-unit tolerance a reach starting 3 units away adds 1 to
                                ' the from-count.
                                If Not pRelationalOp.Disjoint(pPoint1) Then
                                    pNumFeatureFrom = pNumFeatureFrom + 1
                                End If
                                If Not pRelationalOp.Disjoint(pPoint2) Then
                                    pNumFeatureTo = pNumFeatureTo + 1
                                End If

                                pFeature1 = pFeatureCursor1.NextFeature
                            Loop
                            If Not pFeatureCursor1 Is Nothing Then
                                Marshal.ReleaseComObject(pFeatureCursor1)
                                pFeatureCursor1 = Nothing
                            End If
                            ' An outlet needs at least one reach ending at it and none starting
                            ' there, for example to=1 and from=0.
                            If lVIPType = 0 Then  'outlet point
                                If pNumFeatureTo > 0 And pNumFeatureFrom = 0 Then
                                    strMsg = "  End of checking point: name=" & sName & _
                                    " oid=" & pFeature.OID & " - No PROBLEM found."
                                Else
                                    lError = lError + 1
                                    strMsg = "  End of checking point: name=" & sName & _
                                    " oid=" & pFeature.OID & " - PROBLEM: outlet point does not have right river connectivity."
                                End If
                                txtlogFile.WriteLine(strMsg)
                            End If
                            ' Types 2, 3 and 4 need reaches both ending and starting at the point,
                            ' for example to=1 and from=1.
                            If lVIPType = 2 Or lVIPType = 4 Or lVIPType = 3 Then  'boundary point
                                If pNumFeatureTo > 0 And pNumFeatureFrom > 0 Then
                                    strMsg = "  End of checking point: name=" & sName & _
                                    " oid=" & pFeature.OID & " - No PROBLEM found."
                                Else
                                    'check if dead inflow (4) or diversion points (3)
                                    bDead = False
                                    ' When no endpoint lies at the point at all, the point sits on
                                    ' the interior of a line; it passes only if its name ends in
                                    ' "_x" and exactly one reach passes through it.
                                    If pNumFeatureFrom = 0 And pNumFeatureTo = 0 Then
                                        If sName.EndsWith("_x") Then
                                            ' Recounts the reaches through the same search area; a
                                            ' result of 2 or more still makes it a problem.
                                            lSum = pFeatureClass.FeatureCount(pSpatialFilter)
                                            If lSum = 1 Then
                                                bDead = True
                                            Else
                                                bDead = False
                                            End If
                                        Else
                                            bDead = False
                                        End If
                                    Else
                                        bDead = False
                                    End If

                                    If Not bDead Then
                                        lError = lError + 1
                                        strMsg = "  End of checking point: name=" & sName & _
                                        " oid=" & pFeature.OID & " - PROBLEM: split point does not have right river connectivity."
                                    Else
                                        strMsg = "  End of checking point: name=" & sName & _
                                            " oid=" & pFeature.OID & " - No PROBLEM: split point is on a merged river line."
                                    End If

                                End If
                                txtlogFile.WriteLine(strMsg)
                            End If
                            ' An inlet needs exactly one reach starting at it and none ending
                            ' there; two starting reaches count as a problem.
                            If lVIPType = 1 Then    'inlet point
                                If pNumFeatureTo = 0 And pNumFeatureFrom = 1 Then
                                    strMsg = "  End of checking point: name=" & sName & _
                                    " oid=" & pFeature.OID & " - No PROBLEM found."
                                Else
                                    lError = lError + 1
                                    strMsg = "  End of checking point: name=" & sName & _
                                    " oid=" & pFeature.OID & " - PROBLEM: inlet point does not have right river connectivity."
                                End If
                                txtlogFile.WriteLine(strMsg)
                            End If
                        Catch ex As Exception
                            ' A TYPE read failure counts as one problem for this point.
                            lError = lError + 1
                            ' Without a TYPE field every point would fail in the same way, so the
                            ' first one logs the cause and the exception is rethrown, which ends
                            ' the check with -1.
                            If pApFieldType Is Nothing Then
                                strMsg = "  End of checking point: name=" & sName & _
                                " oid=" & pFeature.OID & " - PROBLEM: invalid TYPE field does not exist in " & _
                                pFeatureClass1.AliasName & " layer."
                                txtlogFile.WriteLine(strMsg)
                                Throw ex
                            Else
                                ' A bad TYPE value only marks this point, and the loop goes on to
                                ' the next project point.
                                strMsg = "  End of checking point: name=" & sName & _
                                " oid=" & pFeature.OID & " - PROBLEM: invalid TYPE field value."
                                txtlogFile.WriteLine(strMsg)
                                ApConfigWork.apProgMgr.SetMsg(strMsg)
                            End If
                        End Try
                    End If
                    ' Progress text shows the running project point count against the river total
                    ' set above.
                    pProgressBar.Message = "Checking VIP Relevance (" & lCount & " of " & pNumFeaturetotal & ")"
                    pProgressBar.Step()
                    pFeature = pFeatureCursor.NextFeature
                Loop
            End If

            ' Points of any other TYPE value are logged as checked but are neither judged nor
            ' counted.
            Return lError

        Catch ex As Exception

            ' The cancel text is rethrown; other errors are logged with the class name and give
            ' -1.
            If ex.Message = "Operation cancelled by the user!" Then
                Throw ex
            End If
            If Not txtlogFile Is Nothing Then
                txtlogFile.WriteLine(Me.GetType.ToString & ", " & ex.ToString)
            End If
            sMsgError = "Problem running: CheckSchelVIPRelevance, " & ex.ToString
            Return -1
        Finally
            ' Both the per-point reach cursor and the outer point cursor are released on every
            ' path.
            If Not pFeatureCursor1 Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor1)
                pFeatureCursor1 = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pProgressBar Is Nothing Then
                pProgressBar.Hide()
            End If

            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfig.Write2Log("CheckSkelVIPRelevance. ", False, tStart, True, "")
            End If
        End Try
    End Function

    ''' <summary>
    ''' Scans every row of a table and records in arList each value of FieldName that occurs more
    ''' than once, by counting the rows that carry each value; it returns 0 when the scan completes,
    ''' -1 at the first blank value and -2 on an exception, with the reason in sMsg.
    ''' </summary>
    Public Function CheckUniqueID(ByVal inTable As ITable, ByVal FieldName As String, ByVal arList As ArrayList, Optional ByRef sMsg As String = "") As Integer

        Dim iIndex As Integer
        Dim fieldType As esriFieldType
        Dim strApos As String = ""
        Dim strVal As String
        Dim pDataset As IDataset
        Dim sTableName As String
        Dim classAttributeCursor As ICursor
        iIndex = -1
        Dim lCount As Integer = 0
        Try
            ' The table's dataset name is used only in the blank-value message.
            pDataset = inTable
            sTableName = pDataset.Name
            ' A field that is not found skips the scan and returns 0 with an empty list, which
            ' callers log as all unique.
            iIndex = inTable.Fields.FindField(FieldName)
            If iIndex >= 0 Then
                Dim field As IField
                field = inTable.Fields.Field(iIndex)
                fieldType = field.Type
                ' String and date values are wrapped in apostrophes in the WHERE clause, and
                ' numeric values are left bare.
                If fieldType = esriFieldType.esriFieldTypeString Or fieldType = esriFieldType.esriFieldTypeDate Then
                    strApos = "'"
                End If

                ' Non-recycling search cursor over all rows, released in Finally whatever the
                ' outcome.
                classAttributeCursor = inTable.Search(Nothing, False)
                Dim classAttribute As IRow
                classAttribute = classAttributeCursor.NextRow()
                Dim theQueryFilter As IQueryFilter
                theQueryFilter = New QueryFilter
                Do Until classAttribute Is Nothing
                    'a row without a value raises an error here, so the value is checked first
                    Try
                        ' Concatenating with an empty string turns the field value into text, so
                        ' an empty or unreadable value leaves strVal empty.
                        strVal = "" & classAttribute.Value(iIndex)
                    Catch ex As Exception
                        strVal = ""
                    End Try
                    ' The first blank value stops the scan; duplicates collected so far stay in
                    ' arList, but the callers list them only when 0 is returned.
                    If strVal <> "" Then
                        ' A value already recorded is not queried again, so values A, B, A query A
                        ' once, add it, and skip the second A.
                        If arList.Contains(strVal) = False Then
                            ' Embedded apostrophes are doubled, so the name O'Neil becomes
                            ' NAME='O''Neil'.
                            theQueryFilter.WhereClause = FieldName & "=" & strApos & Replace(strVal, "'", "''") & strApos
                            ' A RowCount above 1 means the value is shared by several rows; the
                            ' table is queried once for each distinct value not yet recorded.
                            lCount = inTable.RowCount(theQueryFilter)
                            If lCount > 1 Then
                                arList.Add(strVal)
                            End If
                        End If
                    Else
                        sMsg = "  Blank value found in " & FieldName & " field. [" & sTableName & "]"
                        ' Returns -1 with a message naming the field and the table.
                        Return -1
                    End If
                    classAttribute = classAttributeCursor.NextRow()
                Loop
            End If
            ' 0 means the scan finished; arList tells whether duplicates were found.
            Return 0
        Catch ex As Exception
            Dim sAdd As String
            sAdd = "Problem running: CheckUniqueID, "
            sMsg = sAdd & ex.ToString
            ' -2 covers any failure such as a bad query, with the exception text in sMsg.
            Return -2
        Finally
            ' The cursor is released on every return path, including the early -1.
            If Not classAttributeCursor Is Nothing Then
                Marshal.ReleaseComObject(classAttributeCursor)
                classAttributeCursor = Nothing
            End If

        End Try
    End Function
#End Region
End Class
