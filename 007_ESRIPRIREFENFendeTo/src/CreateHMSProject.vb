' An ArcMap command that builds an HEC-HMS project folder from files the user picks in a dialog.
' OnClick checks that the document is saved and that configuration loads, stores the current
' document, map and view in fields, and calls HMSProjectSetupWp, which wraps HMSProjectSetupWk.
' The worker copies the met, basin, optional gage and DSS files, appends a .run entry, and writes
' the .hms and control files. It then copies shapefile-type files from the configured raster
' output folder. A report or error text comes back through the ByRef exMessage string, and OnClick
' shows it. HMSProjectSetupWk relies on m_map, m_mousecursor and m_activeview having been set by
' OnClick first.
Imports System.IO
Imports System.Text
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' The three GUID constants below give the COM class, interface and events identities; changing any
''' of them registers the command as a different COM object.
''' </summary>
<ComClass(CreateHMSProject.ClassId, CreateHMSProject.InterfaceId, CreateHMSProject.EventsId)> _
Public Class CreateHMSProject
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"

    Public Const ClassId As String = "DCE6BBA9-6EEF-41DB-951C-8FC1819A1D27"
    Public Const InterfaceId As String = "FBD212E0-BFA2-4584-8A75-2731D4B25C1C"
    Public Const EventsId As String = "891D1719-7209-4546-9D33-E08C8D4CD69F"

#End Region

#Region "Member Variables"

    ''' <summary>
    ''' Host application received as the hook in OnCreate; document, map and status bar access all
    ''' go through it.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' Document, map and view fields are refreshed on every click and then read by
    ''' HMSProjectSetupWk.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Holds the CreateHMSProject form reference across clicks, so a dialog left from an earlier
    ''' run can be closed before a new one is built.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String

    'utility class provided by ApFramework.dll
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen

#End Region

#Region "Boilerplate Methods"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "_CreateHMSProject Implementations"
    ''' <summary>
    ''' Sets the command's captions and name, loads configuration, then reads the help topic, which
    ''' can only be read after initConfig has run.
    ''' </summary>
    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_bitmap = Nothing

        MyBase.m_category = HMSConfig.ToolsCategory

        MyBase.m_caption = "Create GARNEMEX-HMS Project"
        MyBase.m_message = "Create GARNEMEX-HMS Project"
        ' The name joins category and caption with an underscore, for example "Tools" gives
        ' "Tools_Create GARNEMEX-HMS Project".
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption

        'init: extract from BrinoDor configuration file 
        initConfig("BrinoDor.xml", False, "Ap", 0, "")

        MyBase.m_helpFile = ApConfig.helpFileName
        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, _
                                                "HMSProjectSetup", _
                                                ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.RKEY_ECC_HelpTopic), _
                                                "", "")
        ' An empty configured topic falls back to the caption.
        m_helpTopic = CStr(IIf(m_helpTopic = "", MyBase.m_caption, m_helpTopic))

    End Sub

    ''' <summary>
    ''' Re-reads document, focus map and active view on each click, because the user may have
    ''' switched documents or maps since the last run.
    ''' </summary>
    Public Overloads Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The map object is assigned to the IActiveView field, and the worker's Finally block
            ' refreshes it.
            m_activeview = m_map

            Dim exMsg As String = ""
            'make sure current document is saved
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                exMsg = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMsg, MsgBoxStyle.Information, MyBase.m_caption)
                Exit Sub
            End If

            'init: extract Ap configuration
            If Not initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                exMsg = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMsg, MsgBoxStyle.Information, MyBase.m_caption)
                Exit Sub
            End If

            'wait mouse cursor 
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            'Process current ws 
            HMSProjectSetupWp(exMsg)

            ' A non-empty exMsg is either the copy report or exception text, and both are shown;
            ' the value "20000" is shown to nobody. An empty exMsg, as after a cancelled dialog,
            ' shows nothing.
            If exMsg <> "" Then
                If exMsg <> "20000" Then
                    MsgBox(exMsg, MsgBoxStyle.Information, MyBase.m_caption)
                End If
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, MyBase.m_caption)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Turns any exception that escapes HMSProjectSetupWk, including one raised in its Finally
    ''' block, into text in exMessage.
    ''' </summary>
    Private Sub HMSProjectSetupWp(ByRef exMessage As String)
        Try
            HMSProjectSetupWk(exMessage)
        Catch ex As Exception
            exMessage = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Returns 20000 (converted to the String "20000") when overwrite is declined, exception text
    ''' on failure, and Nothing otherwise; the user-facing text always goes through exMessage.
    ''' </summary>
    Public Function HMSProjectSetupWk(ByRef exMessage As String) As String
        Dim retVal As String

        Try
            'HMS version written into the project file
            Dim strHMSVersion As String = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "HMSModel", "hmsversion", "", "")
            ' With no configured version, "3.5.0" is written into the .hms file.
            strHMSVersion = CStr(IIf(strHMSVersion = "", "3.5.0", strHMSVersion))

            'wait mouse cursor  
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Creating HMS project."

            'get output_location, check where the input rasters are as a comparison
            Dim output_location As String = ApConfigWork.apProgMgr.GetRasterLocation(HMSConfig.HMSConfigNodeName, m_map.Name)  'create the rasters in a specific directory
            ' Forces a trailing backslash so later concatenation with a file name forms a path,
            ' for example "C:\data" becomes "C:\data\".
            output_location = CStr(IIf(Microsoft.VisualBasic.Right(output_location, 1) = "\", output_location, output_location & "\"))

            ' determine project name
            Dim myProjectName As String = ApConfigWork.apProgMgr.pMap.Name

            'copy the basin and met files to /HMS directory
            If m_hmsFunctions.CreateHMSProject Is Nothing = False Then
                m_hmsFunctions.CreateHMSProject.Close()
            End If

            ' The dialog receives the output location, and ShowDialog blocks until the user closes
            ' it.
            m_hmsFunctions.CreateHMSProject = New frmCreateHMSProject(output_location)
            m_hmsFunctions.CreateHMSProject.ShowDialog()

            If m_hmsFunctions.CreateHMSProject Is Nothing = False Then
                ' Only an accepted dialog continues; otherwise exMessage stays empty and OnClick
                ' shows nothing.
                If m_hmsFunctions.CreateHMSProject.bOK Then

                    Dim hms_location As String = m_hmsFunctions.CreateHMSProject.txtHMSLocation.Text
                    ' The HMS folder is created if missing before any file is written into it.
                    ApConfigWork.MakeSureDirectoryPathExists(hms_location)
                    ' For example, location "C:\hms" and project "Basin1" give
                    ' "C:\hms\Basin1.hms".
                    Dim hmsProjectPath As String = hms_location & "\" & myProjectName & ".hms"
                    Dim pMetFile As String = m_hmsFunctions.CreateHMSProject.txtMetFile.Text
                    Dim pBasinFile As String = m_hmsFunctions.CreateHMSProject.txtBasinFile.Text
                    Dim strCurrentRunName As String = m_hmsFunctions.CreateHMSProject.txtRunName.Text
                    Dim pNewControlFile As String = hms_location & "\" & strCurrentRunName & "_control.control"

                    'Ensure the destination file doesn't already exist
                    Dim pHMSProject As New System.IO.FileInfo(hmsProjectPath)
                    Dim pOverwrite As Boolean
                    ' Non-numeric interval text throws here, before any existing file is deleted
                    ' or any data file is copied.
                    Dim lInterval As Long = CType(m_hmsFunctions.CreateHMSProject.cboInterval.Text, Long)

                    ' If the user answers No, the code leaves the Try with retVal 20000 and copies
                    ' nothing. If the user answers Yes, the old .hms is deleted before any copy,
                    ' so a later failure leaves no project file.
                    If pHMSProject.Exists Then
                        If MsgBox(hmsProjectPath & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Overwrite") = MsgBoxResult.No Then
                            retVal = 20000
                            Exit Try
                        End If

                        pOverwrite = True

                        'Now delete the original and then copy the new file in.
                        pHMSProject.Delete()
                    End If

                    'Log Something
                    Dim pReportString As StringBuilder = New StringBuilder
                    ' The report collects one line per written file and becomes exMessage at the
                    ' end; any exception replaces it entirely.
                    pReportString.Append("--- HMS project file copy report ---")
                    pReportString.Append(vbCrLf)
                    pReportString.Append(vbCrLf)
                    pReportString.Append(pHMSProject.Name & " successfully copied")
                    pReportString.Append(vbCrLf)


                    'copy the met file into the HMS directory
                    Dim hms_met As FileInfo = New FileInfo(pMetFile)
                    ' The met file is copied with overwrite on; a missing source file throws into
                    ' the outer Catch, and files already copied stay in place.
                    hms_met.CopyTo(hms_location & "\" & hms_met.Name, True)
                    pReportString.Append(hms_met.Name & " successfully copied")
                    pReportString.Append(vbCrLf)

                    Dim gaging As String = m_hmsFunctions.CreateHMSProject.txtGageFile.Text
                    Dim gageFile As FileInfo = New FileInfo(gaging)
                    ' The gage file is optional and is copied only when it exists, renamed after
                    ' the project, for example "gages.txt" becomes "Basin1.gage".
                    If gageFile.Exists Then
                        gageFile.CopyTo(hms_location & "\" & myProjectName & ".gage", True)
                        pReportString.Append(gageFile.Name & " successfully copied")
                        pReportString.Append(vbCrLf)
                    End If


                    'Now copy the DSS dataset if it exists.
                    Dim pDSSFilePath As String = pMetFile.Substring(0, pMetFile.Length - 4) & ".dss"
                    Dim pDSS As FileInfo = New FileInfo(pDSSFilePath)

                    ' pDSS.Exists also decides later whether the .run and .hms files get a "DSS
                    ' File" line.
                    If pDSS.Exists Then
                        pDSS.CopyTo(hms_location & "\" & pDSS.Name, True)
                        pReportString.Append(pDSS.Name & " successfully copied")
                        pReportString.Append(vbCrLf)
                    End If

                    Dim hms_basin As FileInfo = New FileInfo(pBasinFile)
                    hms_basin.CopyTo(hms_location & "\" & hms_basin.Name, True)
                    pReportString.Append(hms_basin.Name & " successfully copied")
                    pReportString.Append(vbCrLf)

                    'create *.run file and its content
                    Dim strRunFilePath As String = hms_location & "\" & myProjectName & ".run"
                    Using sw As New StreamWriter(strRunFilePath, True) 'always append
                        sw.WriteLine("Run: " & strCurrentRunName)
                        sw.WriteLine("      Default Description: Yes")
                        If pDSS.Exists Then
                            sw.WriteLine("      DSS File: " & pDSS.Name)
                        End If
                        sw.WriteLine("      Basin: " & myProjectName)
                        ' The Precip name is the met file name without its extension, for example
                        ' "storm" for "storm.met", matching the Precipitation entry in the .hms.
                        sw.WriteLine("      Precip: " & Path.GetFileNameWithoutExtension(hms_met.Name))
                        ' This control name must match the Control entry in the .hms and the name
                        ' passed to WriteHMSControlFile.
                        sw.WriteLine("      Control: " & strCurrentRunName & "_control")
                        sw.WriteLine("End:")
                        sw.Flush()
                        sw.Close()
                    End Using
                    pReportString.Append(myProjectName & ".run successfully copied")
                    pReportString.Append(vbCrLf)

                    'Create Control File
                    '------------------------------------------------------------------------
                    'Get Form Values (Start and End from Form; Interval is read earlier)
                    'and check for the hms control file
                    '------------------------------------------------------------------------
                    Dim dtStart As DateTime = m_hmsFunctions.CreateHMSProject.dtStart.Value
                    Dim dtEnd As DateTime = m_hmsFunctions.CreateHMSProject.dtEnd.Value

                    'Write the .hms/project file that describes this basin and its contents.
                    '---------------------------------------------------------------------------------
                    'Write fresh .hms file
                    '---------------------------------------------------------------------------------
                    '⎪*******************************************************************************
                    '│ Write the .hms file
                    '˫*******************************************************************************
                    Dim tw As New StreamWriter(hmsProjectPath)
                    tw.WriteLine("Project: " & myProjectName)
                    tw.WriteLine("     Description: GeoHMS generated project for " & myProjectName)
                    tw.WriteLine("     Version: " & strHMSVersion)
                    If pDSS.Exists Then
                        tw.WriteLine("      DSS File: " & pDSS.Name)
                    End If
                    tw.WriteLine("End:")
                    tw.WriteLine("")
                    ' Strips the last four characters of the met name to name the precipitation
                    ' entry.
                    tw.WriteLine("Precipitation: " & hms_met.Name.Substring(0, hms_met.Name.Length - 4))
                    tw.WriteLine("     FileName: " & hms_met.Name)
                    tw.WriteLine("     Description: GeoHMS generated met file for " & myProjectName)
                    tw.WriteLine("End:")
                    tw.WriteLine("")
                    tw.WriteLine("Basin: " & myProjectName)
                    tw.WriteLine("     FileName: " & hms_basin.Name)
                    tw.WriteLine("     Description: GeoHMS generated basin file for " & myProjectName)
                    tw.WriteLine("End:")
                    tw.WriteLine("")
                    ' Project settings are fixed defaults and do not depend on any dialog input.
                    tw.WriteLine("ProjectSettings:")
                    tw.WriteLine("     Default Unit System: English")
                    tw.WriteLine("     Default Loss Method: Initial+Constant")
                    tw.WriteLine("     Default Transform Method: Modified Clark")
                    tw.WriteLine("     Default Baseflow Method: Recession")
                    tw.WriteLine("     Default Route Method: Muskingum")
                    tw.WriteLine("     Default Precip Method: Specified Average")
                    tw.WriteLine("     Default Evapotrans Method: Unspecified Evapotranspiration")
                    tw.WriteLine("     Default Snow Method: Undefined")
                    tw.WriteLine("End:")
                    tw.WriteLine("")
                    tw.Flush()

                    ' For example, run name "Run1" gives "C:\hms\Run1_control.control".
                    Dim pControlFilePath As String = hms_location & "\" & strCurrentRunName & "_control.control"
                    Dim pControlFile As New System.IO.FileInfo(pControlFilePath)

                    ' The Control entry always goes into the .hms. An existing control file of that
                    ' name is deleted, and in both cases the control file is rewritten below.
                    Using tw
                        tw.WriteLine("")
                        tw.WriteLine("Control: " & strCurrentRunName & "_control")
                        tw.WriteLine("     FileName: " & strCurrentRunName & "_control.control")
                        tw.WriteLine("     Description:")
                        tw.WriteLine("End:")
                        tw.Flush()
                    End Using
                    ' An old control file of the same name is removed before the fresh one is
                    ' written.
                    If pControlFile.Exists Then
                        pControlFile.Delete()
                    End If
                    tw.Close()
                    'Write fresh control file
                    ArcHydroOp.WriteHMSControlFile(pControlFilePath, strCurrentRunName & "_control", dtStart, dtEnd, lInterval)
                    pReportString.Append(strCurrentRunName & "_control.control successfully copied")
                    pReportString.Append(vbCrLf)

                    'Copy all geodatabase layers
                    Dim SourceInfo As DirectoryInfo = New DirectoryInfo(output_location)
                    Dim DestInfo As DirectoryInfo = New DirectoryInfo(hms_location)

                    ' Only the values are used, through ContainsValue; they carry the leading dot
                    ' because FileInfo.Extension does. The match is case-sensitive, so ".SHP" is
                    ' skipped.
                    Dim RasterHash As Hashtable = New Hashtable
                    RasterHash.Add("map", ".map")
                    RasterHash.Add("mod", ".mod")
                    RasterHash.Add("dbf", ".dbf")
                    RasterHash.Add("shp", ".shp")
                    RasterHash.Add("shx", ".shx")
                    RasterHash.Add("sbx", ".sbx")
                    RasterHash.Add("sbn", ".sbn")
                    RasterHash.Add("prj", ".prj")

                    ' Files are copied only when both the source and HMS folders exist; otherwise
                    ' this step adds nothing to the report.
                    If SourceInfo.Exists And DestInfo.Exists Then
                        For Each RasterFile As FileInfo In SourceInfo.GetFiles()
                            If RasterHash.ContainsValue(RasterFile.Extension) Then
                                'make it dynamic like that so when we need to handle the Wheres or others this will be easier to handle
                                Dim strDestPath As String = hms_location & "\" & RasterFile.Name
                                ' From here hmsProjectPath holds the source file path, not the
                                ' .hms path.
                                hmsProjectPath = output_location & RasterFile.Name

                                'Grab the raster from the specified location        
                                Dim strRaster As String = hmsProjectPath
                                If ApConfigBasic.fileExist(strRaster, 0) Then
                                    'now copy it to the new directory
                                    Dim fiDest As FileInfo = New FileInfo(strDestPath)

                                    'Remove the file if it already exists there
                                    If fiDest.Exists Then
                                        Try
                                            fiDest.Delete()
                                        Catch ex As Exception
                                            pReportString.Append(RasterFile.Name & " already exists in the HMS project directory and could not be deleted")
                                            pReportString.Append(vbCrLf)
                                            Continue For
                                        End Try
                                    End If

                                    'Copy the source file.
                                    File.Copy(hmsProjectPath, strDestPath, False)
                                    pReportString.Append(RasterFile.Name & " successfully copied")
                                    pReportString.Append(vbCrLf)
                                Else
                                    pReportString.Append(RasterFile.Name & " does not exist in the source directory")
                                    pReportString.Append(vbCrLf)
                                End If
                            End If
                        Next
                    End If

                    exMessage = pReportString.ToString
                End If
            End If

        Catch ex As Exception
            ' ToString includes the stack trace, and that full text goes to both the message and
            ' the return value.
            exMessage = ex.ToString
            retVal = exMessage
        Finally
            ' Refreshes the map on every exit path, including a declined overwrite.
            m_activeview.Refresh()
        End Try

        HMSProjectSetupWk = retVal
    End Function

#End Region

End Class
