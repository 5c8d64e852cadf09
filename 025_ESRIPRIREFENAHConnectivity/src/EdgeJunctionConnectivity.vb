' Adds an ArcMap command that fills a table linking each polyline edge to the point junctions at
' its two ends. A click refreshes the map references and loads the tool configuration if needed.
' It then calls EdgeJunctionConnectivityWp, which describes the needed layers and table and asks
' the program manager to resolve them. The resolved set goes to EdgeJunctionConnectivityWk, which
' clears the table and, inside an edit session, writes one row per edge with the edge HYDROID and
' the HYDROID of the first junction found at each end. Ends with extra junctions are written to a
' temp log that opens in Notepad after the run.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' COM-visible toolbar command. The three GUIDs given to ComClass are the same values kept as
''' constants in the region below, so changing one means changing both.
''' </summary>
<ComClass("DCD59836-1EF1-4B81-B723-A5BBE837482C", "45352108-1444-4CB8-862F-EEE553FB537D", "D057D10C-1CE4-42B1-95B6-E16BF945CDED")> _
Public Class EdgeJunctionConnectivity
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "DCD59836-1EF1-4B81-B723-A5BBE837482C"
    Public Const InterfaceId As String = "45352108-1444-4CB8-862F-EEE553FB537D"
    Public Const EventsId As String = "D057D10C-1CE4-42B1-95B6-E16BF945CDED"
#End Region

    ''' <summary>
    ''' m_app and m_doc are set in OnCreate, while m_map, m_activeView and m_mouseCursor are only
    ''' filled in OnClick. EdgeJunctionConnectivityWk uses m_app and m_mouseCursor, so it needs both
    ''' to have run on this instance.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_configLANVANEX As ApConfigLANVANEX
    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String

    ''' <summary>
    ''' Sets the BaseCommand caption, category, message, tooltip, name and help ID. The help topic
    ''' starts as the caption and is turned into a full topic in OnCreate.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Edge Junction Connectivity"
            m_category = "AHConnectivity"  'localizable text
            m_message = "Edge Junction Connectivity" 'localizable text
            m_toolTip = "Edge Junction Connectivity"
            m_name = "EdgeJunctionConnectivity" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")
            m_helpTopic = m_caption
            m_helpID = 203

        Catch ex As Exception
            MsgBox("EdgeJunctionConnectivity construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the application and document only when the hook is an IMxApplication. In any other
    ''' host these fields stay Nothing, and the help file and topic are not set either.
    ''' </summary>
    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If (TypeOf hook Is IMxApplication) Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)

                m_helpFile = ApConfigLANVANEX.helpFileName
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("EdgeJunctionConnectivity creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the document and focus map again at each click, so a document opened after OnCreate is
    ''' used. The XML configuration is initialized only when XMLLoaded reports it missing, and the
    ''' run starts with silent = 0 so the result message is shown.
    ''' </summary>
    Public Overloads Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)  'current document in ArcMap
            m_map = m_doc.FocusMap 'data frame in current document
            m_activeView = CType(m_map, IActiveView)
            m_mouseCursor = New MouseCursor
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.init(m_app, "ArcHydroTools.xml", True, "ApR", "")

            EdgeJunctionConnectivityWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("EdgeJunctionConnectivity activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' The command is never disabled; whether the needed layers exist is checked only when it runs.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A nonzero silent value suppresses only the completion box; messages about layer resolution
    ''' are still shown. The method builds the layer request, resolves it through
    ''' apConfigWork.apProgMgr and hands the result to EdgeJunctionConnectivityWk.
    ''' </summary>
    Private Sub EdgeJunctionConnectivityWp(Optional ByVal silent As Integer = 0)

        Try

            ' Without the program manager no layers can be resolved, so the command stops here
            ' with a plain message box.
            If apConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Return
            End If

            Dim cMsg As String

            'Create ApLayers object
            Dim apLayers As New ApLayers

            '-------------------------- Create map layer definitions -----------------------

            'Build HydroJunction feature layer
            Dim apLayer As ApLayer = apLayers.Create("HydroJunction", True, ApLayer.ApLayerType.iTpFeature, ApLayer.ApLayerCreation.iCreateVirtual, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            ' Both feature layers are virtual and their HYDROID field need not exist. The table
            ' defined below is required, and all three of its fields must exist, so those fields
            ' are a hard precondition.
            Dim apFields As ApFields = apLayer.Fields

            Dim apField As ApField = apFields.Create("HYDROID", ApField.ApFieldMustExist.iFldMustExistNo, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)  'HYDROID

            apLayers.Add(apLayer, apLayer.TagName)

            'Build HydroEdge feature layer
            apLayer = apLayers.Create("HydroEdge", True, ApLayer.ApLayerType.iTpFeature, ApLayer.ApLayerCreation.iCreateVirtual, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            apFields = apLayer.Fields

            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.iFldMustExistNo, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)  'HYDROID

            apLayers.Add(apLayer, apLayer.TagName)

            'Build EdgeJunctionConnectivity table
            apLayer = apLayers.Create("EdgeJnConn", False, ApLayer.ApLayerType.iTpTable, ApLayer.ApLayerCreation.iCreateRequired)
            apFields = apLayer.Fields

            apField = apFields.Create("FEATUREID", ApField.ApFieldMustExist.iFldMustExistYes, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)  'FEATUREID

            apField = apFields.Create("FROMJNID", ApField.ApFieldMustExist.iFldMustExistYes, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)  'FROMJUNCTIONID

            apField = apFields.Create("TOJNID", ApField.ApFieldMustExist.iFldMustExistYes, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)  'TOJUNCTIONID

            apLayers.Add(apLayer, apLayer.TagName)

            ' Settings for resolution, keyed by ApConfigWork constants: title, help file path
            ' built from the application path, help topic, verify flag 0, current map name and
            ' configuration node name.
            Dim pCollection As New dCollection
            pCollection.Add(m_caption, ApConfigWork.K_Title)
            pCollection.Add(ApConfig.AppPath() & ApConfigLANVANEX.helpFileName, ApConfigWork.K_HelpFileName)
            pCollection.Add(m_helpTopic, ApConfigWork.K_HelpTopic)
            pCollection.Add(0, ApConfigWork.K_Verify)
            pCollection.Add(m_map.Name, ApConfigWork.K_MapName)
            pCollection.Add(ApConfig.ConfigNodeName(""), ApConfigWork.K_ConfigNodeName)

            ' The result collection holds the resolved ApLayers at position 0. When that is
            ' Nothing, position 1 holds an ApError.
            Dim resultCollection As dCollection = apConfigWork.apProgMgr.GetApLayersByCollection(apLayers, pCollection)

            Dim inApLayers As ApLayers = CType(resultCollection.GetValue(0), ApLayers)
            If inApLayers Is Nothing Then
                Dim pApError As ApError = CType(resultCollection.GetValue(1), ApError)
                If pApError IsNot Nothing Then
                    cMsg = "Problem with input themes.  Operation cancelled!"
                    ' When the error message is the text "20000", nothing is shown and the method
                    ' ends quietly. Any other error is shown with the cancel notice appended, and
                    ' a Nothing ApError also ends the method without a message.
                    If pApError.Message <> CStr(20000) Then
                        cMsg = pApError.ToString & " " & cMsg
                        ApConfigG.ShowMessage(cMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                        Return
                    End If

                End If
            Else
                ' An empty resolved set is also treated as failure, because the work method looks
                ' up each of the three tag names.
                If inApLayers.Count = 0 Then
                    cMsg = "Problem with input layers,Operation cancelled!"
                    ApConfigG.ShowMessage(cMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                    Return
                End If

                ' The returned string is either the success count or the exception text from the
                ' work method, so both are shown in the same way.
                Dim msg As String = EdgeJunctionConnectivityWk(inApLayers, m_caption)

                'Do not show completion message if run from the Batch Processing form.
                If (silent = 0) AndAlso (msg <> "") Then
                    MsgBox(msg, vbInformation, m_caption)
                End If

            End If


        Catch ex As Exception
            ' Exceptions raised here are reported in a box titled with the command name. The work
            ' method's own errors come back as its return value instead.
            MsgBox(ex.Message, vbInformation, "EdgeJunctionConnectivity")
        End Try

    End Sub
    ''' <summary>
    ''' Takes the resolved set with the tags HydroJunction, HydroEdge and EdgeJnConn and returns a
    ''' message. For each edge it creates a table row with the edge HYDROID, queries junctions at
    ''' the from point and then at the to point, and writes the first match for each end into
    ''' FROMJNID and TOJNID.
    ''' </summary>
    Public Function EdgeJunctionConnectivityWk(ByVal apLayers As ApLayers, ByVal title As String) As String

        Dim pFeatCursor As IFeatureCursor = Nothing
        Dim pFeatCursor1 As IFeatureCursor = Nothing
        Dim pFileStream As FileStream = Nothing
        Dim pStreamWriter As StreamWriter = Nothing
        Dim pFileName As String = Nothing
        Dim lCount As Long = 0
        ' lEdgeJnConnCnt counts matched ends, not edges. With 3 edges matched at both ends and 1
        ' edge with only a from junction, it ends at 7. lCount counts edges since the last save.
        Dim lEdgeJnConnCnt As Long = 0
        Dim lQueryCount As Long
        Dim founderr As Boolean
        Dim startedEditing As Boolean = False

        Try

            Dim apLayer As ApLayer
            Dim pFCHydroJunction As IFeatureClass
            Dim apLayer1 As ApLayer
            Dim pFCHydroEdge As IFeatureClass

            apLayer = apLayers.GetApLayerByTagName("HydroJunction")
            'Assign local variables..................................................
            pFCHydroJunction = CType(apLayer.pLayer, IFeatureLayer).FeatureClass
            ' Field indexes are updated against each actual feature class before any ApField Index
            ' is read below.
            apLayer.Fields.UpdateFieldsIndex(CType(pFCHydroJunction, ITable))

            apLayer1 = apLayers.GetApLayerByTagName("HydroEdge")
            pFCHydroEdge = CType(apLayer1.pLayer, IFeatureLayer).FeatureClass
            apLayer1.Fields.UpdateFieldsIndex(CType(pFCHydroEdge, ITable))

            Dim apLayer2 As ApLayer = apLayers.GetApLayerByTagName("EdgeJnConn")
            Dim pTable As ITable = apLayer2.pTable
            'Register the EdgeJnConn table as Versioned
            Dim pDataset As IDataset = CType(pTable, IDataset)
            Dim pWorkspace As IWorkspace = pDataset.Workspace

            ' The table's dataset is registered as versioned before editing starts, and its
            ' workspace is the one the edit session opens on.
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)
            'this part of code did not work when the EdgeJnConn table was loaded for the 1st time,
            'so it is placed after versioning the table. This is to avoid the conflict message
            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Establishing Edge Junction Connectivity"
            ' startedEditing is set right after StartEditing succeeds, so the Finally block knows
            ' whether there is a session of its own to close.
            apConfigWork.Editor.StartEditing(pWorkspace)
            startedEditing = True
            apConfigWork.Editor.StartOperation()
            ' The rows of an earlier run are removed first, so a run on the same data does not
            ' append a second set.
            pTable.DeleteSearchedRows(Nothing)

            Dim apFieldHydroJunction As ApField = apLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim apFieldHydroEdge As ApField = apLayer1.Fields.GetApFieldByTagName("HYDROID")

            Dim apFieldFeatureID As ApField = apLayer2.Fields.GetApFieldByTagName("FEATUREID")
            Dim apFieldFromJnID As ApField = apLayer2.Fields.GetApFieldByTagName("FROMJNID")
            Dim apFieldToJnID As ApField = apLayer2.Fields.GetApFieldByTagName("TOJNID")

            '------------------------------------------- Process model data hydroedge -------------------------------------------

            pFeatCursor = pFCHydroEdge.Search(Nothing, False)
            ' The edge cursor is non-recycling (second Search argument False), so each feature
            ' returned stays usable while rows are stored and junction cursors are opened.
            Dim pFeature As IFeature = pFeatCursor.NextFeature

            '------------------------------------------- Process hydroedge -------------------------------------------
            Dim pFeature1 As IFeature
            Dim pFromPoint As IPoint
            Dim pToPoint As IPoint
            Dim pRow As IRow

            Dim lCnt As Long

            Dim DateString As String 'this strings holds a unique datetime string that is appended to the file name
            Dim DateTimeNow0 As DateTime = DateTime.Now
            Dim bISGMT As Boolean = True
            Dim iYear, iMonth, iDay, iHour, iMinute, iSecond, iMSecond As Integer
            Dim TempPath As String = IO.Path.GetTempPath
            ' The timestamp, taken with the GMT flag set, goes into the log name in the temp
            ' folder so that separate runs write to separate files. The log is created even when
            ' no problem is found.
            DateString = ApConfigBasic.GetDateTimeAsString(DateTimeNow0, bISGMT, iYear, iMonth, iDay, iHour, iMinute, iSecond, iMSecond) 'to differentiate names of files for different runs of the function 
            pFileName = (TempPath & "EdgeJnConnectivity" & DateString & ".log")
            pFileStream = New FileStream(pFileName, FileMode.OpenOrCreate, FileAccess.Write)

            pStreamWriter = New StreamWriter(pFileStream)

            pStreamWriter.WriteLine("Edge Junction Connectivity")
            pStreamWriter.WriteLine("File Creation Date: " & Date.Now.Date)
            pStreamWriter.WriteLine("File Creation Time: " & Date.Now.ToString("hh:mm:ss"))
            ' Every edge gets exactly one row, stored before the junction lookups. An edge with no
            ' junction at one end still has a row, with that junction field left unset.
            Do Until pFeature Is Nothing
                Dim pCurve As ICurve = CType(pFeature.ShapeCopy, ICurve)

                pFromPoint = pCurve.FromPoint
                pToPoint = pCurve.ToPoint

                pRow = pTable.CreateRow
                pRow.Value(apFieldFeatureID.Index) = pFeature.Value(apFieldHydroEdge.Index)
                pRow.Store()

                Dim pCursorFrom As IFeatureCursor
                ' Junctions are searched with the Contains relation against the from point. lCnt
                ' counts the hits: only the first sets FROMJNID, and each further hit is logged
                ' with both OIDs and sets founderr. For example, two junctions at one end give one
                ' stored ID and one log line.
                pCursorFrom = ApConfig.SpatialQuery(pFCHydroJunction, pFromPoint, esriSpatialRelEnum.esriSpatialRelContains, lQueryCount)
                pFeatCursor1 = pCursorFrom

                pFeature1 = pFeatCursor1.NextFeature

                lCnt = 0
                Do Until pFeature1 Is Nothing
                    lCnt = lCnt + 1
                    If lCnt = 1 Then
                        pRow.Value(apFieldFromJnID.Index) = pFeature1.Value(apFieldHydroJunction.Index)
                        pRow.Store()
                        lEdgeJnConnCnt = lEdgeJnConnCnt + 1
                    Else
                        pStreamWriter.WriteLine("More than one junction found at the from point of the edge with OID = " & pFeature.OID & _
                        ". OID of the Junction  = " & pFeature1.OID)
                        founderr = True
                    End If

                    pFeature1 = pFeatCursor1.NextFeature
                Loop
                ' Each per-end cursor is released before the next query, so only one junction
                ' cursor is held at a time. Setting pFeatCursor1 to Nothing keeps the Finally
                ' block from releasing it twice.
                If Not pFeatCursor1 Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor1)
                    pFeatCursor1 = Nothing
                End If

                Dim pCursorTo As IFeatureCursor
                ' The to point gets the same handling and fills TOJNID, so one edge adds 0, 1 or 2
                ' to lEdgeJnConnCnt.
                pCursorTo = ApConfig.SpatialQuery(pFCHydroJunction, pToPoint, esriSpatialRelEnum.esriSpatialRelContains, lQueryCount)
                pFeatCursor1 = pCursorTo

                pFeature1 = pFeatCursor1.NextFeature

                lCnt = 0
                Do Until pFeature1 Is Nothing
                    lCnt = lCnt + 1
                    If lCnt = 1 Then
                        pRow.Value(apFieldToJnID.Index) = pFeature1.Value(apFieldHydroJunction.Index)
                        pRow.Store()
                        lEdgeJnConnCnt = lEdgeJnConnCnt + 1
                    Else
                        pStreamWriter.WriteLine("More than one junction found at the to point of the edge with OID = " & pFeature.OID & _
                        ". OID of the Junction  = " & pFeature1.OID)
                        founderr = True
                    End If

                    pFeature1 = pFeatCursor1.NextFeature
                Loop
                If Not pFeatCursor1 Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor1)
                    pFeatCursor1 = Nothing
                End If

                lCount = lCount + 1
                ' Every 5000 edges the operation is stopped and the edits saved. A new session and
                ' operation are then opened on the same workspace, so each saved batch holds at
                ' most 5000 edges.
                If lCount = 5000 Then
                    apConfigWork.Editor.StopOperation("")
                    apConfigWork.Editor.StopEditing(True)
                    apConfigWork.Editor.StartEditing(pWorkspace)
                    apConfigWork.Editor.StartOperation()
                    lCount = 0
                End If

                pFeature = pFeatCursor.NextFeature

            Loop

            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            ' Saves the final partial batch; for example, the last 1200 edges of an 11200-edge
            ' run.
            apConfigWork.Editor.StopOperation("")
            apConfigWork.Editor.StopEditing(True)

            ' The number reported counts matched edge ends, so it can be up to twice the number of
            ' edges.
            Return lEdgeJnConnCnt & " connectivity established between HydroEdges and HydroJunctions!"

        Catch ex As Exception
            ' On failure the exception text is returned as the result message, and the unsaved
            ' edits are discarded in the Finally block.
            Return ex.ToString
        Finally

            'release com objects
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            If Not pFeatCursor1 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor1)
                pFeatCursor1 = Nothing
            End If

            ' Still editing here means the loop did not reach the normal stop, so the open
            ' operation is stopped and the edits made since the last save are discarded. After a
            ' normal run the session has already been saved and closed.
            If startedEditing AndAlso apConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                apConfigWork.Editor.StopOperation("")
                apConfigWork.Editor.StopEditing(False)
            End If
            ' Forcing a collection and waiting for finalizers lets COM wrappers that were not
            ' released explicitly, such as features and rows from the loop, be finalized before
            ' the method returns.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()


            ' The writer is flushed and closed before the stream and before Notepad starts, so the
            ' opened log holds every line written.
            If Not pStreamWriter Is Nothing Then
                pStreamWriter.Flush()
                pStreamWriter.Close()
            End If
            If Not pFileStream Is Nothing Then
                pFileStream.Close()
            End If
            ' Notepad opens only when some edge end matched more than one junction. The quoted
            ' path allows spaces in the temp folder.
            If (founderr = True) Then
                Shell("notepad """ & pFileName & """", AppWinStyle.NormalFocus)
            End If
        End Try
    End Function

End Class
