' Builds a meteorologic model file using the Specified Average precipitation method, plus a
' matching gage file, from the subbasin polygons of the focus map. OnCreate sets up the command's
' captions and help topic once. Each click checks that the document is saved and that the
' configuration loads. It then maps the input layer and fields through a form in
' SpecifiedHyetographWp and hands the chosen layers to SpecifiedHyetographWk, which writes both
' files while filling in empty gage names inside an edit session. Results and errors travel back
' through the ByRef exMessage string, where an empty value or "20000" shows no message.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt


<ComClass(SpecifiedHyetograph.ClassId, SpecifiedHyetograph.InterfaceId, SpecifiedHyetograph.EventsId)> _
Public Class SpecifiedHyetograph
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the class, its interface and its events to COM through the ComClass
    ''' attribute, so changing any of them makes it a different COM class.
    ''' </summary>
    Public Const ClassId As String = "7124a7c6-ce94-4df8-813b-626b6f364f3b"
    Public Const InterfaceId As String = "c103f08f-c67c-4367-adfa-ee50d149a98c"
    Public Const EventsId As String = "1522b32b-5235-4267-9053-940d115fd8b3"
#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' COM creation needs a public parameterless constructor, so all real setup waits for OnCreate.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Command Implementation"

    ''' <summary>
    ''' The hook passed to OnCreate; the document, map and active view below are fetched again on
    ''' every click so they follow whichever map has focus at that time.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor

    ''' <summary>
    ''' Used only to read the project's unit system name, which goes into both the met file and the
    ''' gage file.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions()

    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen

    ''' <summary>
    ''' Runs once when the framework creates the command, before any click.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        m_app = hook

        m_bitmap = Nothing
        m_category = ToolsCategory
        m_caption = "Specified Hyetograph"
        m_message = "Specified Hyetograph"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption

        'init apconfig
        initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName

        ' The configured topic, or the caption as a fallback, is overwritten two lines later, so
        ' the help topic always ends up as "Meteorologic Model".
        m_helpTopic = apProgMgr.GetFunctionParam(HMSConfigNodeName, "MeteorologicModel", apProgMgr.GetResString(ApFramework.ApConfigWork.ApKeyConstants.Config_HelpTopicID), "", "")
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        m_helpTopic = "Meteorologic Model"

    End Sub

    Public Overrides Sub OnClick()
        Try

            ' Read fresh on every click, because SpecifiedHyetographWk uses m_map for paths and
            ' m_activeview for the final refresh.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            Dim exMessage As String = ""

            ' An unsaved document is rejected first, before the configuration is reloaded.
            If Not apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                exMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Return
            End If

            ' The configuration is loaded again on every click, so a failed load stops the run
            ' even if OnCreate succeeded.
            If Not initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                exMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Return
            End If

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' On return, exMessage holds a success text, an error text, or stays empty when the
            ' user cancelled.
            SpecifiedHyetographWp(exMessage)

            If exMessage <> "" Then
                ' "20000" is treated as a silent outcome, so no message box appears for it.
                If exMessage <> "20000" Then
                    MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                End If
                Return
            End If

            Return

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            Return
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Describes the required inputs, lets the user map them to real layers and fields through the
    ''' input form, and passes the result to SpecifiedHyetographWk.
    ''' </summary>
    Private Sub SpecifiedHyetographWp(ByRef exMessage As String)

        Try

            'Create empty ApLayers for input/output mapping
            Dim inApLayers As New ApLayers
            ' The tag "Subbasin" is the key that SpecifiedHyetographWk later uses to find this
            ' polygon layer.
            Dim inApLayer As ApLayer = inApLayers.Create("Subbasin", True, ApFramework.ApLayer.ApLayerType.apPolygonLayer)
            Dim inApFields As ApFields = inApLayer.Fields 'BasinFeatureClassTagName

            ' NAME and PRECIPGAGE must exist on the chosen layer, while TOTSTORMPRECIP below may
            ' be absent.
            Dim inApField As ApField = inApFields.Create("NAME", ApField.ApFieldMustExist.apMustExistTrue, esriFieldType.esriFieldTypeInteger)
            inApFields.Add(inApField, inApField.TagName)
            inApField = inApFields.Create("PRECIPGAGE", ApField.ApFieldMustExist.apMustExistTrue, esriFieldType.esriFieldTypeString)
            inApFields.Add(inApField, inApField.TagName)

            inApField = inApFields.Create("TOTSTORMPRECIP", ApField.ApFieldMustExist.apMustExistFalse, esriFieldType.esriFieldTypeDouble)
            inApFields.Add(inApField, inApField.TagName)

            inApLayer.Fields = inApFields
            inApLayers.Add(inApLayer, inApLayer.TagName)

            'Open input/output form
            Dim colValues As dCollection = New dCollection()
            ' Each setting for the input form is keyed by a resource string taken from the
            ' configuration constants.
            colValues.Add(m_caption, apProgMgr.GetResString(ApFramework.ApConfigWork.ApKeyConstants.Config_FormCaption))
            ' Builds a help link from the help file path, "::/", the manual page and an anchor;
            ' for example, the topic "Meteorologic Model" gives the anchor "Meteorologic_Model".
            colValues.Add(ApConfig.AppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), apProgMgr.GetResString(ApFramework.ApConfigWork.ApKeyConstants.Config_ToolHelpFile))
            colValues.Add(m_helpTopic, apProgMgr.GetResString(ApFramework.ApConfigWork.ApKeyConstants.Config_HelpTopicID))
            colValues.Add(1, apProgMgr.GetResString(ApFramework.ApConfigWork.ApKeyConstants.Config_InputLayerForm))
            colValues.Add(m_map.Name, apProgMgr.GetResString(ApFramework.ApConfigWork.ApKeyConstants.Config_InputLayerCaption))
            colValues.Add(HMSConfig.HMSConfigNodeName, apProgMgr.GetResString(ApFramework.ApConfigWork.ApKeyConstants.Config_AppName))

            ' Item "0" of the returned collection holds the mapped layers and item "1" holds an
            ' ApError when the mapping failed.
            Dim retAp As dCollection = apProgMgr.GetApLayersByCollection(inApLayers, colValues)
            If retAp Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Return
            End If

            inApLayers = CType(retAp.GetValue("0"), ApLayers)
            ' No layers and no error means the user cancelled, so exMessage stays empty and
            ' OnClick shows nothing.
            If inApLayers Is Nothing Then
                Dim curApError As ApError = CType(retAp.GetValue("1"), ApError)
                If Not curApError Is Nothing Then
                    exMessage = curApError.Message
                Else
                    'Cancelled by user
                End If
                Return
            End If

            'Do process (inApLayers)
            SpecifiedHyetographWk(inApLayers, exMessage)

        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, "SubbasinTimeSeriesWp")
        End Try

    End Sub

    ''' <summary>
    ''' Asks for the met file path and writes the met file and, if allowed, the gage file. It walks
    ''' every subbasin feature, writing one met block per named subbasin and one gage block per
    ''' distinct gage.
    ''' </summary>
    Public Function SpecifiedHyetographWk(ByVal apLayers As ApFramework.ApLayers, ByRef exMessage As String) As String

        Dim apLayer As ApFramework.ApLayer
        Dim inFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim inFeatureClass As IFeatureClass
        Dim inFeature As IFeature
        Dim inTotalFeatureCount As Long
        Dim inFeatureCursor As IFeatureCursor

        Dim newMetFileStream As FileStream
        Dim newGageFileStream As FileStream
        Dim pSProg As IStepProgressor
        Dim appStatusBar As IStatusBar

        Dim metFileWriter As StreamWriter
        Dim gageFileWriter As StreamWriter

        Try
            ' Keys are the gage IDs already written, so each gage appears only once in the gage
            ' file even when several subbasins share it.
            Dim subbasinGageTable As Hashtable '"subbasin", GAGEID

            Dim metfile, gagefile, versionNo, modelName As String
            Dim gCount As Long
            Dim overwriteGage As Boolean
            Dim metPath As String

            Dim gageID As Object

            subbasinGageTable = New Hashtable

            metPath = apProgMgr.GetRasterLocation(HMSConfigNodeName, m_map.Name)
            ' Makes sure the folder ends in a backslash; for example, "C:\proj" becomes
            ' "C:\proj\", which is then joined with the map name and ".met".
            metPath = IIf(Microsoft.VisualBasic.Right(metPath, 1) <> "\", metPath & "\", metPath)
            modelName = apProgMgr.pMap.Name
            metfile = metPath & modelName & ".met"
            versionNo = apProgMgr.GetFunctionParam(HMSConfigNodeName, "HMSModel", "HMSVersion", "", "")
            ' An unconfigured version falls back to "3.5.0" and is written into both file headers.
            versionNo = IIf(versionNo = "", "3.5.0", versionNo)
            modelName = apProgMgr.pMap.Name

            ' Only one instance of the shared path form is kept, so any earlier one is closed
            ' before a new one opens.
            If Not (MetFilePathForm Is Nothing) Then
                MetFilePathForm.Close()
            End If
            Dim w As New frmMetFileSelection(metPath)
            MetFilePathForm = w
            MetFilePathForm.txtMetFile.Text = metfile
            MetFilePathForm.ShowDialog()
            ' If the shared form reference is cleared once the dialog closes, the function returns
            ' "20000" without writing anything.
            If (MetFilePathForm Is Nothing) Then
                Return "20000"
            Else
                metfile = MetFilePathForm.txtMetFile.Text
            End If

            ' Replaces the last four characters, assumed to be ".met", with ".gage"; for example,
            ' "C:\p\Model.met" becomes "C:\p\Model.gage".
            gagefile = metfile.Substring(0, metfile.Length - 4) & ".gage"

            Dim gageinfo As System.IO.FileInfo = New System.IO.FileInfo(metfile)

            If gageinfo.Exists Then
                ' Declining leaves exMessage empty, so OnClick ends quietly and no file is
                ' touched.
                If MsgBox(metfile & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Overwrite") = MsgBoxResult.No Then
                    Exit Function
                End If
                gageinfo.Delete()
            End If
            ' The old file was deleted above, so OpenOrCreate always starts from an empty file
            ' here.
            newMetFileStream = New FileStream(metfile, FileMode.OpenOrCreate, FileAccess.Write)
            metFileWriter = New StreamWriter(newMetFileStream)

            gageinfo = New System.IO.FileInfo(gagefile)
            overwriteGage = False
            If gageinfo.Exists Then
                ' Declining keeps the existing gage file; overwriteGage then stays False and
                ' blocks every later gage write, so only the met file is produced.
                If MsgBox(gagefile & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Gage File Overwrite") = MsgBoxResult.Yes Then
                    overwriteGage = True
                    gageinfo.Delete()
                End If
            Else
                overwriteGage = True
            End If

            If overwriteGage = True Then
                newGageFileStream = New FileStream(gagefile, FileMode.OpenOrCreate, FileAccess.Write)
                gageFileWriter = New StreamWriter(newGageFileStream)
                ' The gage manager is named after the met file's base name, so both files share
                ' the same name.
                gageFileWriter.WriteLine("Gage Manager: " & System.IO.Path.GetFileNameWithoutExtension(newMetFileStream.Name))
                gageFileWriter.WriteLine("     Version: " & versionNo)
                gageFileWriter.WriteLine("End:")
                gageFileWriter.WriteLine("")
            End If

            apLayer = apLayers.GetApLayerByTagName("Subbasin")
            inFeatureLayer = apLayer.pLayer
            inFeatureClass = inFeatureLayer.FeatureClass


            'Update Field Index
            apLayer.Fields.UpdateFieldsIndex(inFeatureClass)

            'Get Associated Fields
            Dim curSubbasinName As ApFramework.ApField = apLayer.Fields.GetApFieldByTagName("NAME")
            Dim curPrecipGage As ApFramework.ApField = apLayer.Fields.GetApFieldByTagName("PRECIPGAGE")
            Dim curTotalStormPrecip As ApFramework.ApField = apLayer.Fields.GetApFieldByTagName("TOTSTORMPRECIP")

            ' A non-recycling cursor returns a separate feature object for each row, and the loop
            ' edits and stores these objects.
            inFeatureCursor = inFeatureClass.Search(Nothing, False)
            inTotalFeatureCount = inFeatureClass.FeatureCount(Nothing)

            appStatusBar = m_app.StatusBar
            'Init. progress bar 
            pSProg = appStatusBar.ProgressBar
            pSProg.Show()
            ' With zero or one feature, the range, message and stepping of the progress bar are
            ' never set up.
            If (inTotalFeatureCount > 1) Then
                pSProg.MaxRange = inTotalFeatureCount
                pSProg.MinRange = 0
                pSProg.Message = "Defining meteorologic model."
                pSProg.StepValue = 1
                pSProg.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Defining meteorologic model."
            inFeature = inFeatureCursor.NextFeature

            Dim curDataset As IDataset = inFeatureClass
            Dim curWorkspace As IWorkspace = curDataset.Workspace
            ' Reads PROJUNIT from the table named "BasinHeader" plus ProjectID in the same
            ' workspace as the subbasins.
            Dim unitSystemName As String = m_hmsFunctions.ReturnHMSUnit(curWorkspace, _
                                                                        "BasinHeader" & ProjectID, "PROJUNIT")
            gCount = 0

            ' Continue is checked once per feature; the progress message tells the user that Esc
            ' cancels.
            Dim pTrackCancelMsg As ITrackCancel = New CancelTracker
            ' Writes the met header first, then the method parameter block, and each block ends
            ' with "End:" and a blank line.
            metFileWriter.WriteLine("Meteorology: " & System.IO.Path.GetFileNameWithoutExtension(newMetFileStream.Name))
            metFileWriter.WriteLine("   Description: Met model created with GARNEMEX-GeoHMS v6.0")
            metFileWriter.WriteLine("   Last Modified Date: " & Date.Now.Date)
            metFileWriter.WriteLine("   Last Modified Time: " & Date.Now.ToString("HH:mm:ss"))
            metFileWriter.WriteLine("   Version: " & versionNo)
            metFileWriter.WriteLine("   Unit System: " & unitSystemName)
            metFileWriter.WriteLine("   Precipitation Method: Specified Average")
            metFileWriter.WriteLine("   Use Basin Model: " & modelName)
            metFileWriter.WriteLine("End:")
            metFileWriter.WriteLine("")
            metFileWriter.WriteLine("Precip Method Parameters: Specified Average")
            metFileWriter.WriteLine("   Allow Depth Override: Yes")
            metFileWriter.WriteLine("   Set Missing Data to Zero: No")
            metFileWriter.WriteLine("End:")
            metFileWriter.WriteLine("")

            ' An edit session is needed because empty gage values are written back to the subbasin
            ' features.
            ApConfigWork.Editor.StartEditing(curWorkspace)
            ApConfigWork.Editor.StartOperation()

            Dim nullNameFlag As Boolean
            Do Until inFeature Is Nothing
                gCount += 1
                ' On cancel, the edits are discarded, but the Finally block still closes both
                ' files, which keep whatever was written so far.
                If Not pTrackCancelMsg.Continue Then
                    ApConfigWork.Editor.StopOperation("")
                    ApConfigWork.Editor.StopEditing(False)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(inFeatureCursor)
                    inFeatureCursor = Nothing
                    Exit Function
                End If
                Dim SubbasinName As Object = inFeature.value(curSubbasinName.Index)
                Dim PrecipGage As Object = inFeature.value(curPrecipGage.Index)
                Dim TotalStormPrecip As Object = inFeature.value(curTotalStormPrecip.Index)

                ' An empty gage gets a generated name based on the running count; for example, the
                ' third feature becomes "Precip Gage 3". The name is stored even when the subbasin
                ' name is empty.
                If IsDBNull(PrecipGage) Then
                    PrecipGage = "Precip Gage " & gCount
                    inFeature.value(curPrecipGage.Index) = PrecipGage
                    inFeature.Store()
                End If


                ' Features without a name get no met entry and no gage entry; only the flag
                ' records that they were skipped.
                If IsDBNull(SubbasinName) Then
                    nullNameFlag = True
                Else
                    metFileWriter.WriteLine("Subbasin: " & SubbasinName)
                    metFileWriter.WriteLine("   Gage: " & PrecipGage)
                    ' The total storm depth line is written only when the optional field exists
                    ' and holds a value.
                    If Not IsDBNull(TotalStormPrecip) Then
                        metFileWriter.WriteLine("   Total Storm Precipitation: " & TotalStormPrecip)
                    End If
                    metFileWriter.WriteLine("End:")
                    metFileWriter.WriteLine("")

                    'Continue with gage file
                    If overwriteGage = True Then
                        gageID = PrecipGage
                        If Not (subbasinGageTable.ContainsKey(gageID)) Then
                            gageFileWriter.WriteLine("Gage: " & gageID)
                            gageFileWriter.WriteLine("     Unit System: " & unitSystemName)
                            ' The comparison ignores case, so "english" also gives inch units, and
                            ' any other unit system gives millimetres.
                            If StrComp(unitSystemName, "English", vbTextCompare) = 0 Then
                                gageFileWriter.WriteLine("     Units: IN")
                            Else
                                gageFileWriter.WriteLine("     Units: MM")
                            End If
                            gageFileWriter.WriteLine("     Gage Type: Precipitation")
                            ' Each new gage gets a fixed one-day window, whatever the subbasin
                            ' holds.
                            gageFileWriter.WriteLine("     Start Time: 1 January 2000, 00:00")
                            gageFileWriter.WriteLine("     End Time: 2 January 2000, 00:00")
                            gageFileWriter.WriteLine("End:")
                            gageFileWriter.WriteLine("")
                            subbasinGageTable.Add(gageID, gageID)
                        End If
                    End If

                End If

                inFeature = inFeatureCursor.NextFeature
                ' The progress bar only moves when it was set up above, which needs more than one
                ' feature.
                If (inTotalFeatureCount > 1) Then
                    pSProg.Step()
                    pSProg.Message = "Defining meteorologic model " & gCount & ".. Hit Esc to Cancel"
                End If
            Loop

            ' Saves the generated gage names only after every feature has been processed.
            ApConfigWork.Editor.StopOperation("")
            ApConfigWork.Editor.StopEditing(True)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(inFeatureCursor)
            inFeatureCursor = Nothing

            ' The skipped-name warning takes the place of the success message, even when both
            ' files were written.
            If nullNameFlag Then
                exMessage = "Subbasins with Null Name and Precipitation Gage are skipped and no entry is made in the met file!"
            Else
                If overwriteGage = True Then

                    exMessage = "Following met and gage files are successfully created!"
                    exMessage = exMessage & vbCrLf & "Met file " & metfile & "."
                    exMessage = exMessage & vbCrLf & "Gage file " & gagefile & "."
                Else
                    exMessage = "Met file " & metfile & " is successfully created!"
                End If

            End If
        Catch ex As Exception
            ' On failure, any open edit operation is rolled back, and the full exception text
            ' becomes the message that OnClick shows.
            If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            exMessage = ex.ToString()
            Return exMessage
        Finally
            ' The Finally block runs on every exit, including the early Exit Function paths, so
            ' the writers are flushed and closed and the progress bar is hidden.
            If (Not pSProg Is Nothing) Then
                pSProg.Hide()
            End If
            If (Not metFileWriter Is Nothing) Then
                metFileWriter.Flush()
                metFileWriter.Close()
                metFileWriter = Nothing
            End If
            If (Not newMetFileStream Is Nothing) Then
                newMetFileStream.Close()
                newMetFileStream = Nothing
            End If

            If (Not gageFileWriter Is Nothing) Then
                gageFileWriter.Flush()
                gageFileWriter.Close()
                gageFileWriter = Nothing
            End If
            If (Not newGageFileStream Is Nothing) Then
                newGageFileStream.Close()
                newGageFileStream = Nothing
            End If

            ' Redraws the view so that gage names stored during the edit session show up.
            m_activeview.Refresh()

        End Try
    End Function

#End Region
End Class
