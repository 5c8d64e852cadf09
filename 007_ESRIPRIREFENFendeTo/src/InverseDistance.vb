' Adds a map command that writes an inverse-distance meteorologic model file (.met) and,
' optionally, a precipitation gage file (.gage) from the map's gage point, subbasin and centroid
' layers. OnClick checks that the document is saved and the configuration loads, then calls
' InverseDistanceWp. InverseDistanceWp describes the three required layers and their fields and
' asks apProgMgr to resolve them against the current map. InverseDistanceWk takes the resolved
' layers and asks the user for the met file path. It writes gage blocks from the gage points,
' temporarily joins the centroid table to the subbasin layer to write one node per subbasin, then
' removes the join. Results and errors return as text in the ByRef exMessage, which OnClick shows
' in a message box.
Option Explicit On
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.PRIREFEN.ApFramework
Imports System.Windows.Forms
Imports System.Xml
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The ComClass attribute exposes the command to COM under the three GUID constants below; changing
''' any of them makes it a different COM class to anything that registered the old identities.
''' </summary>
<ComClass(InverseDistance.ClassId, InverseDistance.InterfaceId, InverseDistance.EventsId)> _
Public Class InverseDistance
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "3977b7c9-bb11-4125-84a3-6b56f3d8dc56"
    Public Const InterfaceId As String = "cdce4ddd-f8fd-4371-aafc-73cc141fbaa6"
    Public Const EventsId As String = "1d149f17-d287-48f7-bc07-30f15659e8f7"
#End Region

    ''' <summary>
    ''' m_app is set once from the hook in OnCreate, while m_doc, m_map, m_activeview and
    ''' m_mousecursor are reassigned at the start of every OnClick, so they follow whichever map has
    ''' focus when the command runs.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    ''' <summary>
    ''' m_hmsFunctions supplies the project unit system that InverseDistanceWk reads from the basin
    ''' header table of the subbasin workspace.
    ''' </summary>
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    ''' <summary>
    ''' m_helpTopic holds the configured help topic for this command, or the caption when none is
    ''' configured; InverseDistanceWp turns it into the help page anchor.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen
    Public Sub New()
    End Sub


    ''' <summary>
    ''' OnCreate sets the command's identity properties; m_name, category &amp; "_" &amp; caption,
    ''' is also the key under which the help topic is looked up in the configuration.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)

        '''Add your work specific information here 
        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory 'localizable text 
        m_caption = "Inverse Distance"  'localizable text 
        m_message = "Inverse Distance"  'localizable text 
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption

        ' Configuration is loaded before helpFileName and the help topic parameter are read from
        ' it.
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, m_name, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpTopic), "", "")
        ' An empty configured topic falls back to the caption, "Inverse Distance".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub



    ''' <summary>
    ''' OnClick refreshes the document, map and view references, runs the two guard checks and hands
    ''' off to InverseDistanceWp; every outcome ends in either a message box or a silent return.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim exMessage As String = ""
        Try
            'set pointer to this document
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursorClass
            m_activeview = CType(m_map, IActiveView)

            ' An unsaved document stops the command before any layer lookup, dialog or file is
            ' touched.
            If Not apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                exMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' Configuration is loaded again on each click, and a failure ends the command with a
            ' message instead of continuing with missing settings.
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                exMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            InverseDistanceWp(exMessage)
            ' Empty exMessage means nothing to report, and the text "20000" is also treated as
            ' silent; any other text, including the success summary built by InverseDistanceWk, is
            ' shown to the user.
            If exMessage = "" Then
                Return
            ElseIf exMessage = CStr(20000) Then
                Return
            Else
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Return
            End If
        Catch ex As Exception
            ' Catches anything not handled lower down and shows only the exception message.
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            Return
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' InverseDistanceWp builds the input specification: three feature layers, each with the fields
    ''' it must have, then passes it with dialog settings to apProgMgr. If the layers resolve, it
    ''' forwards them to InverseDistanceWk; otherwise it reports the returned error through
    ''' exMessage.
    ''' </summary>
    Private Sub InverseDistanceWp(ByRef exMessage As String)
        Try
            Dim pApLayers As ApLayers
            Dim pApLayer As ApLayer, pApFields As ApFields, pApField As ApField

            pApLayers = New ApLayers
            ' Subbasin supplies NAME, used as the Subbasin and Node names in the met file, and
            ' HYDROID, the key joined to the centroid layer.
            pApLayer = pApLayers.Create("Subbasin", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("NAME", ApField.ApFieldMustExist.apYes)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.apYes)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' Centroid supplies DRAINID, matched against subbasin HYDROID in the join, and
            ' LATDMS/LONGDMS, which become the node coordinates.
            pApLayer = pApLayers.Create("Centroid", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.apYes)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("LATDMS", ApField.ApFieldMustExist.apYes)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("LONGDMS", ApField.ApFieldMustExist.apYes)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' GAGETYPE is the only field marked apNo, so it may be absent; InverseDistanceWk
            ' checks FieldExist before reading it.
            pApLayer = pApLayers.Create("GagePoint", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("NAME", ApField.ApFieldMustExist.apYes)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("GAGETYPE", ApField.ApFieldMustExist.apNo)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("LATDMS", ApField.ApFieldMustExist.apYes)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("LONGDMS", ApField.ApFieldMustExist.apYes)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' Dialog settings are keyed by resource strings so apProgMgr can find caption, help,
            ' dialog type, current map and the defaults XML tag by name.
            Dim pCol As New dCollection
            pCol.Add(Caption, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apCaption))
            'this replaces the HelpFile and HelpTopic
            pCol.Add(ApConfig.AppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpFile))
            pCol.Add(m_helpTopic, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpTopic))
            pCol.Add(1, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apDialogType))
            pCol.Add(m_map.Name, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apCurrentMap))
            pCol.Add(HMSConfig.HMSConfigNodeName, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apDefaultsXMLTag))

            ' The returned collection holds the resolved ApLayers at item 0 and, when resolution
            ' fails, an ApError at item 1; Nothing means the definition itself could not be
            ' obtained.
            pCol = apProgMgr.GetApLayersByCollection(pApLayers, pCol)
            If pCol Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Sub
            End If
            pApLayers = pCol.GetValue(0)
            ' When both the layers and the error are Nothing, exMessage stays empty and OnClick
            ' ends silently.
            If pApLayers Is Nothing Then
                Dim pApError As ApError = pCol.GetValue(1)
                If Not pApError Is Nothing Then
                    exMessage = pApError.Message
                    Exit Sub
                End If
            Else
                '''code specific to this routine
                InverseDistanceWk(pApLayers, exMessage)
            End If
        Catch ex As Exception
            ' Exceptions are shown here directly, leaving exMessage unchanged, so OnClick shows
            ' nothing more.
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' InverseDistanceWk writes the met file, and the gage file when it is new or replaced, from
    ''' the resolved layers. It returns "" on normal and cancelled paths and exception text on
    ''' failure; the message for the user always goes through exMessage.
    ''' </summary>
    Function InverseDistanceWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        Dim pApLayer As ApLayer, pApField As ApField, pFLayer As IFeatureLayer
        Dim pApFieldCentroidLat As ApField, pApFieldCentroidLon As ApField
        Dim pFClass As IFeatureClass
        Dim pCursor As ICursor = Nothing
        Dim pFCursor As IFeatureCursor = Nothing, pSFCursor As IFeatureCursor = Nothing
        Dim pRow As IRow, pTable As ITable, pFeature As IFeature, pEFeature As IFeature
        Dim idxLatField As Long, idxLonField As Long
        Dim exMetFileName As String, exGFileFileName As String
        Dim pMapName As String, dms() As String, lat As Double, lon As Double, pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, dataset As IDataset
        Dim pGeoDataset As IGeoDataset, pGeoFLayer As IGeoFeatureLayer, SubbasinKey As Object

        Dim pApFieldSubbasinName As ApField, pApFieldHydroID As ApField, pApLayerSubbasin As ApLayer, pFLayerSubbasin As IFeatureLayer, pFClassSubbasin As IFeatureClass
        Dim pApFieldGage As ApField, pApFieldGageType As ApField, pApLayerGage As ApLayer, pFLayerGage As IFeatureLayer, pFClassGage As IFeatureClass
        Dim pApFieldGageLat As ApField, pApFieldGageLon As ApField
        Dim version As String
        Dim gageName As Object
        Dim iValue As Object
        Dim unitSystem As String

        Dim skipSubbasin As Boolean = False             'flag is set if any of the Name, Lat or Long values is Null in the Subbasin attribute table
        Dim metStream As FileStream
        Dim metStreamWriter As StreamWriter
        Dim gageStream As FileStream
        Dim gageStreamWriter As StreamWriter
        Dim isNewGageFile As Boolean
        Dim outMessage As String
        Dim blnWasEditing As Boolean = False

        'get the layers and the fields
        Try
            ' The prior edit state is recorded so the Catch block stops only an edit session that
            ' was not already open when the run began.
            If Not Editor Is Nothing Then blnWasEditing = (Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing)
            pApLayerGage = apLayers.GetApLayerByTagName("GagePoint")
            pFLayerGage = pApLayerGage.pLayer
            pFClassGage = pFLayerGage.FeatureClass
            ' Field indexes are refreshed against the feature class before the .index values are
            ' used to read feature values below; the same is done for the subbasin and centroid
            ' layers.
            pApLayerGage.Fields.UpdateFieldsIndex(pFClassGage)
            pApFieldGage = pApLayerGage.Fields.GetApFieldByTagName("NAME")
            pApFieldGageType = pApLayerGage.Fields.GetApFieldByTagName("GAGETYPE")
            pApFieldGageLat = pApLayerGage.Fields.GetApFieldByTagName("LATDMS")
            pApFieldGageLon = pApLayerGage.Fields.GetApFieldByTagName("LONGDMS")

            pApLayerSubbasin = apLayers.GetApLayerByTagName("Subbasin")
            pFLayerSubbasin = pApLayerSubbasin.pLayer
            pFClassSubbasin = pFLayerSubbasin.FeatureClass
            pApLayerSubbasin.Fields.UpdateFieldsIndex(pFClassSubbasin)
            pApFieldSubbasinName = pApLayerSubbasin.Fields.GetApFieldByTagName("NAME")
            pApFieldHydroID = pApLayerSubbasin.Fields.GetApFieldByTagName("HYDROID")

            Dim inPath As String = apProgMgr.GetRasterLocation(HMSConfig.HMSConfigNodeName, m_map.Name)  'Location to save the files
            ' Ensures a trailing separator, so "C:\proj" becomes "C:\proj\" before file names are
            ' appended.
            inPath = IIf(Right(inPath, 1) = "\", inPath, inPath & "\")
            pMapName = apProgMgr.pMap.Name                'Map Name (Catchment Group name for these files)
            ' The default met path is the output folder plus the map name, for example inPath &
            ' "Map1.met"; the user can change it in the dialog.
            exMetFileName = inPath & pMapName & ".met"
            'Get the Export Paths from the User
            If Not MetFilePathForm Is Nothing Then
                ' Any form left from an earlier run is closed before a new one is created on the
                ' same shared variable.
                MetFilePathForm.Close()
            End If
            MetFilePathForm = New frmMetFileSelection(inPath) 'Path to files
            MetFilePathForm.txtMetFile.Text = exMetFileName ' Initialize textbox text to path .Met file

            MetFilePathForm.ShowDialog()
            ' When MetFilePathForm is Nothing after the dialog closes, the run ends with no file
            ' created and no message.
            If MetFilePathForm Is Nothing Then
                InverseDistanceWk = ""
                Exit Function
            End If

            exMetFileName = MetFilePathForm.txtMetFile.Text
            'Set Gage file name
            exGFileFileName = exMetFileName.Substring(0, exMetFileName.Length - 4) & ".gage"
            'Create .Met and .Gage File Stream and Class Instance for Writing

            Dim metFileInfo As FileInfo  'use to check if file already exists
            metFileInfo = New FileInfo(exMetFileName)

            ' Declining to overwrite returns before any stream is opened; accepting deletes the
            ' old file so the new one starts empty.
            If metFileInfo.Exists Then
                If MsgBox(exMetFileName & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Overwrite") = vbNo Then
                    InverseDistanceWk = ""
                    Exit Function
                Else
                    metFileInfo.Delete()
                End If
            End If
            ' OpenOrCreate always creates a fresh file here, because any existing file was deleted
            ' just above.
            metStream = New FileStream(exMetFileName, FileMode.OpenOrCreate, FileAccess.Write)
            metStreamWriter = New StreamWriter(metStream) 'THE WRITER
            Dim gageFileInfo As New FileInfo(exGFileFileName) 'use to check if file already exists

            ' If the user keeps an existing gage file, isNewGageFile stays False: that file is
            ' left untouched, no gage entries are written, and only the met file is produced.
            If gageFileInfo.Exists Then
                If MsgBox(exGFileFileName & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Gage File Overwrite") = vbYes Then
                    isNewGageFile = True
                    'If .Gage file exists then delete it
                    gageFileInfo.Delete()
                End If
            Else
                isNewGageFile = True
            End If
            version = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "HMSModel", "HMSVersion", "", "")
            ' Without a configured version, "3.4.0" is written in both file headers.
            version = IIf(version = "", "3.4.0", version)
            If isNewGageFile Then
                gageStream = New FileStream(exGFileFileName, FileMode.OpenOrCreate, FileAccess.Write)
                gageStreamWriter = New StreamWriter(gageStream) 'THE WRITER

                'Write the Header information for the .Gage file
                gageStreamWriter.WriteLine("Gage Manager: " & System.IO.Path.GetFileNameWithoutExtension(metStream.Name))
                gageStreamWriter.WriteLine("     Version: " & version)
                gageStreamWriter.WriteLine("End:")
                gageStreamWriter.WriteLine()
            End If
            'get the cantroid layer
            pApLayer = apLayers.GetApLayerByTagName("Centroid")
            pFLayer = pApLayer.pLayer
            pFClass = pFLayer.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFClass)
            pApField = pApLayer.Fields.GetApFieldByTagName("DRAINID")
            pApFieldCentroidLat = pApLayer.Fields.GetApFieldByTagName("LATDMS")
            pApFieldCentroidLon = pApLayer.Fields.GetApFieldByTagName("LONGDMS")

            'get the subbasin featureclass
            pSFCursor = pFClassSubbasin.Search(Nothing, False)
            pEFeature = pSFCursor.NextFeature()

            'Set Mouse Icon to show work in progress
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Defining meteorologic model - Inverse Distance."

            dataset = pFClassSubbasin
            pWorkspace = dataset.Workspace

            pGeoDataset = pFClassSubbasin
            ' Unit system text is read from the table named "BasinHeader" plus the project ID,
            ' field PROJUNIT; it goes into the met header and picks the gage units.
            unitSystem = m_hmsFunctions.ReturnHMSUnit(pWorkspace, "BasinHeader" & HMSConfig.ProjectID, "PROJUNIT")

            'Write the Header information for the .Met file
            metStreamWriter.WriteLine("Meteorology: " & System.IO.Path.GetFileNameWithoutExtension(metStream.Name))
            metStreamWriter.WriteLine("   Description: Met model created with GARNEMEX-GeoHMS v6.0")
            metStreamWriter.WriteLine("   Last Modified Date: " & Date.Now.Date)
            ' "HH" is the 24-hour clock.
            metStreamWriter.WriteLine("   Last Modified Time: " & Date.Now.ToString("HH:mm:ss"))
            metStreamWriter.WriteLine("   Version: " & version)
            metStreamWriter.WriteLine("   Unit System: " & unitSystem)
            metStreamWriter.WriteLine("   Precipitation Method: Inverse Distance Squared")
            metStreamWriter.WriteLine("   Snowmelth Method: None")
            metStreamWriter.WriteLine("Use Basin Model: " & pMapName)
            metStreamWriter.WriteLine("End:")
            metStreamWriter.WriteLine()

            'loop through all gages and write them to the met file and the gage file
            pFCursor = pFClassGage.Search(Nothing, False)
            pFeature = pFCursor.NextFeature
            Dim lonV As Object, latV As Object
            Do While Not pFeature Is Nothing
                gageName = pFeature.Value(pApFieldGage.index)
                ' A null gage name stops the whole run. The GoTo leaves the Try, but Finally still
                ' closes both files, so they keep whatever was written up to that point.
                If IsDBNull(gageName) Then  'If gage name is Null then skip
                    skipSubbasin = True
                    exMessage = "Gage polygon with Null name found. Assign names and try again!"
                    GoTo endOfFunction
                End If
                metStreamWriter.WriteLine("Gage: " & gageName)
                ' Without a GAGETYPE field every gage is Non Recording; with the field,
                ' "Recording" in any letter case gives Recording and other text gives Non
                ' Recording.
                If Not pApFieldGageType.FieldExist Then
                    metStreamWriter.WriteLine("   Type: Non Recording")
                Else
                    iValue = pFeature.Value(pApFieldGageType.index)
                    ' A null GAGETYPE value writes no Type line for that gage.
                    If Not IsDBNull(iValue) Then
                        If StrComp(iValue, "Recording", CompareMethod.Text) = 0 Then
                            metStreamWriter.WriteLine("   Type: Recording")
                        Else
                            metStreamWriter.WriteLine("   Type: Non Recording")
                        End If
                    End If

                End If

                metStreamWriter.WriteLine("End:")
                metStreamWriter.WriteLine()
                If isNewGageFile Then
                    latV = pFeature.Value(pApFieldGageLat.index)
                    lonV = pFeature.Value(pApFieldGageLon.index)

                    gageStreamWriter.WriteLine("Gage: " & gageName)
                    gageStreamWriter.WriteLine("     Unit System: " & unitSystem)
                    ' "English" in any letter case gives inches; any other unit text, including
                    ' empty, gives millimetres.
                    If StrComp(unitSystem, "English", CompareMethod.Text) = 0 Then
                        gageStreamWriter.WriteLine("     Units: " & "IN")
                    Else
                        gageStreamWriter.WriteLine("     Units: " & "MM")
                    End If
                    gageStreamWriter.WriteLine("     Gage Type: " & "Precipitation")
                    gageStreamWriter.WriteLine("     Start Time: " & "1 January 2000, 00:00")
                    gageStreamWriter.WriteLine("     End Time: " & "2 January 2000, 00:00")

                    ' Coordinates are written only when both latitude and longitude are present;
                    ' otherwise the gage entry has no coordinate lines.
                    If Not (IsDBNull(latV) Or IsDBNull(lonV)) Then
                        dms = latV.ToString.Split("_")
                        ' Expects "deg_min_sec", for example "-97_30_36". Degrees with a leading
                        ' minus, "-0" too, subtract the minutes and seconds: -97 - 30/60 - 36/3600
                        ' = -97.51. Fewer than three parts throws, and the Catch below reports it.
                        If Not dms(0).TrimStart().StartsWith("-") Then
                            ' A non-negative example: "35_15_18" gives 35 + 15/60 + 18/3600 =
                            ' 35.255.
                            lat = dms(0) + dms(1) / 60 + dms(2) / 3600
                        Else
                            lat = dms(0) - dms(1) / 60 - dms(2) / 3600
                        End If
                        gageStreamWriter.WriteLine("     Latitude Degrees: " & lat)
                        dms = lonV.ToString.Split("_")
                        If Not dms(0).TrimStart().StartsWith("-") Then
                            lon = dms(0) + dms(1) / 60 + dms(2) / 3600
                        Else
                            lon = dms(0) - dms(1) / 60 - dms(2) / 3600
                        End If
                        gageStreamWriter.WriteLine("     Longitude Degrees: " & lon)
                    End If

                    gageStreamWriter.WriteLine("End:")
                    gageStreamWriter.WriteLine()
                End If

                pFeature = pFCursor.NextFeature
            Loop
            ' Released and cleared here so the Finally block does not release the same cursor a
            ' second time.
            Marshal.ReleaseComObject(pFCursor)
            pFCursor = Nothing

            ' The precipitation method block is written once, after the gage blocks.
            metStreamWriter.WriteLine("Precip Method Parameters: Inverse Distance")
            metStreamWriter.WriteLine("   Set Missing Data to Zero: No")
            metStreamWriter.WriteLine("   Use Indexing: No")
            metStreamWriter.WriteLine("End:")
            metStreamWriter.WriteLine()
            pGeoFLayer = pFLayerSubbasin
            dataset = CType(pFClass, IDataset)
            ' Joins the centroid table to the subbasin layer, matching subbasin HYDROID to
            ' centroid DRAINID; a failing join leaves text in exMessage and ends the run.
            GDBHelper.JoinTableToLayer(pGeoFLayer, pFClass, pApFieldHydroID.Name, pApField.Name, exMessage)
            If exMessage <> "" Then
                GoTo endOfFunction
            End If
            Dim pDT As IDisplayTable
            pDT = pFLayerSubbasin
            ' The display table is the joined view, so each row carries subbasin columns plus the
            ' matching centroid columns.
            pTable = pDT.DisplayTable
            pCursor = pTable.Search(Nothing, False)
            ' Joined columns are qualified by the centroid dataset's browse name, e.g.
            ' "Centroid:LATDMS"; the unqualified name is tried when the qualified one is not
            ' found.
            idxLatField = pTable.FindField(dataset.BrowseName & ":" & pApFieldCentroidLat.Name)
            If idxLatField = -1 Then
                idxLatField = pTable.FindField(pApFieldCentroidLat.Name)
            End If
            idxLonField = pTable.FindField(dataset.BrowseName & ":" & pApFieldCentroidLon.Name)
            If idxLonField = -1 Then
                idxLonField = pTable.FindField(pApFieldCentroidLon.Name)
            End If

            pRow = pCursor.NextRow
            Do While Not pRow Is Nothing
                ' The subbasin name is read from the feature fetched by the joined row's OID,
                ' using the subbasin class field index rather than the display table's.
                pEFeature = pFClassSubbasin.GetFeature(pRow.OID)
                latV = pRow.Value(idxLatField)
                lonV = pRow.Value(idxLonField)
                SubbasinKey = pEFeature.Value(pApFieldSubbasinName.index)
                ' A subbasin with a null name or no matching centroid coordinates is left out and
                ' flagged, and the loop continues.
                If IsDBNull(SubbasinKey) Or IsDBNull(latV) Or IsDBNull(lonV) Then
                    skipSubbasin = True
                Else
                    metStreamWriter.WriteLine("Subbasin: " & SubbasinKey)
                    ' The node carries the subbasin's own name, so each subbasin refers to a node
                    ' of the same name.
                    metStreamWriter.WriteLine("Node: " & SubbasinKey)
                    dms = latV.ToString.Split("_")
                    If Not dms(0).TrimStart().StartsWith("-") Then
                        lat = dms(0) + dms(1) / 60 + dms(2) / 3600
                    Else
                        lat = dms(0) - dms(1) / 60 - dms(2) / 3600
                    End If
                    metStreamWriter.WriteLine("Node Latitude Degrees: " & lat)

                    dms = lonV.ToString.Split("_")
                    If Not dms(0).TrimStart().StartsWith("-") Then
                        lon = dms(0) + dms(1) / 60 + dms(2) / 3600
                    Else
                        lon = dms(0) - dms(1) / 60 - dms(2) / 3600
                    End If
                    metStreamWriter.WriteLine("Node Longitude Degrees: " & lon)
                    ' Every subbasin node gets weight 1.0; unlike the other blocks, no blank line
                    ' follows this End:.
                    metStreamWriter.WriteLine("Node Weight: " & "1.0")
                    metStreamWriter.WriteLine("End:")
                End If
                pRow = pCursor.NextRow
            Loop
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' Removes the join on the normal path, so the subbasin layer is left without the
            ' centroid columns.
            GDBHelper.RemoveAllJoinsLayer(pFLayerSubbasin, exMessage)

            ' The skip warning replaces the success message, although both files have already been
            ' written without the skipped subbasins.
            If skipSubbasin Then
                exMessage = "Subbasins with Null Name, LatDMS or LongDMS are skipped and no entry is made in the met file!"
                GoTo endOfFunction
            End If
            ' The success text is returned in exMessage, and OnClick shows it; it names the gage
            ' file only when one was written.
            If isNewGageFile Then
                outMessage = "Following met and gage files are successfully created!"
                outMessage = outMessage & ControlChars.NewLine & "Met file " & exMetFileName & "."
                outMessage = outMessage & ControlChars.NewLine & "Gage file " & exGFileFileName & "."
                exMessage = outMessage
                GoTo endOfFunction
            Else
                exMessage = "Met file " & exMetFileName & " is successfully created!"
                GoTo endOfFunction
            End If

        Catch ex As Exception
            ' If an edit session begun during the run is open, it is stopped without saving edits.
            If Not blnWasEditing AndAlso Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                Editor.StopOperation("")
                Editor.StopEditing(False)
            End If
            ' The join is in place once the display table has been read, so it is removed here.
            If Not pTable Is Nothing Then
                GDBHelper.RemoveAllJoinsLayer(pFLayerSubbasin, exMessage)
            End If
            ' exMessage carries the full exception text, type and stack trace included, and the
            ' same text is returned.
            exMessage = ex.ToString
            InverseDistanceWk = exMessage
            GoTo endOfFunction
        Finally
            ' Finally releases whichever cursors are still held, covering both normal and early
            ' exits.
            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not pSFCursor Is Nothing Then
                Marshal.ReleaseComObject(pSFCursor)
                pSFCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            ' Each writer is flushed and closed before its underlying stream, so buffered text
            ' reaches the file.
            If Not metStreamWriter Is Nothing Then
                metStreamWriter.Flush()
                metStreamWriter.Close()
                metStreamWriter = Nothing
            End If
            If Not metStream Is Nothing Then
                metStream.Close()
                metStream = Nothing
            End If

            If Not gageStreamWriter Is Nothing Then
                gageStreamWriter.Flush()
                gageStreamWriter.Close()
                gageStreamWriter = Nothing
            End If
            If Not gageStream Is Nothing Then

                gageStream.Close()
                gageStream = Nothing
            End If
            ' The view is refreshed after every run, successful or not.
            m_activeview.Refresh()
        End Try
endOfFunction:
        ' InverseDistanceWp ignores this return value and relies on exMessage.
        Return InverseDistanceWk
    End Function

End Class
