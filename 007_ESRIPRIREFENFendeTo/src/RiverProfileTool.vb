' Implements an ArcMap map tool that draws an elevation profile of one or more river lines in a
' dockable window. OnCreate sets up the tool and locates the dockable window. OnClick checks that
' the document is saved, reads the DEM tag name from configuration, initialises the profile form
' once and verifies the layers through VerifyLayers, which uses BasicLayersOK and FindLayers.
' OnMouseUp turns a click into an ordered set of river polylines (the clicked river, a Shift-built
' ordered selection, or a Ctrl downstream trace), samples them against the DEM raster and hands
' the resulting point collections to the form. OnClick must run before clicks are handled, because
' it fills the document, form and DEM tag fields that OnMouseUp reads.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports System.Windows.Forms
Imports System.Collections

''' <summary>
''' Exposed to COM through ComClass and derived from BaseTool, so ArcMap drives it through OnCreate,
''' OnClick, OnMouseUp and Deactivate.
''' </summary>
<ComClass(RiverProfileTool.ClassId, RiverProfileTool.InterfaceId, RiverProfileTool.EventsId)> _
Public Class RiverProfileTool
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    'These GUIDs provide the COM identity for this class and its COM interfaces.
    Public Const ClassId As String = "006A3173-9734-40DA-B446-CA0D5A51963A"
    Public Const InterfaceId As String = "2200286D-D756-49DF-A95A-0AA93AA44299"
    Public Const EventsId As String = "28BD67FC-EE7C-4D01-95FA-C7FDC569FAF4"
#End Region

    ''' <summary>
    ''' Used as the function key when reading the ProfileDEM and help topic parameters from
    ''' configuration.
    ''' </summary>
    Private c_ToolName As String = "RiverProfileTool"
    ''' <summary>
    ''' Tag name of the DEM raster layer. It stays empty until OnClick reads it, and FindLayers and
    ''' BasicLayersOK both look layers up by it.
    ''' </summary>
    Private k_ProfileDEM As String

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions

    Private m_helpTopic As String
    Private m_progMgr As ApProgworkMgr
    ''' <summary>
    ''' OnClick replaces this with the program manager's pUtils; the instance created here serves
    ''' only until then.
    ''' </summary>
    Private m_utilsGen As New ApUtilsGen

    ''' <summary>
    ''' Passed as the second argument to every allLayersOk call.
    ''' </summary>
    Dim s As String

    ''' <summary>
    ''' Layer set built by FindLayers and reused across clicks; Deactivate sets it to Nothing.
    ''' </summary>
    Private m_apLayers As ESRI.PRIREFEN.ApFramework.ApLayers
    ''' <summary>
    ''' bELayersOk means the river and DEM layers are bound (enough to profile); bAllLayersOk means
    ''' the full allLayersOk check passed. OnMouseUp only re-verifies while bELayersOk is False.
    ''' </summary>
    Private bELayersOk As Boolean
    Private bAllLayersOk As Boolean

    Private m_pDockWinMgr As IDockableWindowManager
    Private m_pDockWin As IDockableWindow
    ''' <summary>
    ''' Form hosted inside the dockable window, taken from its UserData on the first OnClick.
    ''' </summary>
    Private m_frmProfileWin As frmProfileWin
#Region "Component Category Registration"
    ''' <summary>
    ''' Adds the class to the MxCommands category on COM registration so ArcMap can list it as a
    ''' command.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register the Commands MxCommands Category
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister the Commands MxCommands Category
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region


    Public Sub New()
        MyBase.New()
    End Sub

#Region "Overridden Class Methods"
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try


            ' The hook is cast to both interfaces, so it must be the application object that also
            ' manages dockable windows. Any failure in this method is swallowed by the empty
            ' Catch, leaving the fields Nothing.
            m_app = CType(hook, IApplication)
            m_pDockWinMgr = CType(hook, IDockableWindowManager)
            Dim psClid As New ESRI.ArcGIS.esriSystem.UID

            psClid.Value = "{3AEF329C-46F1-4252-B480-98D68B151126}"
            ' The profile window is looked up by its class id; OnClick and OnMouseUp reuse
            ' m_pDockWin to show and dock it.
            m_pDockWin = m_pDockWinMgr.GetDockableWindow(psClid)

            'Add the tool functionality into Arc
            m_category = HMSConfig.ToolsCategory
            m_caption = "River Profile"
            m_message = "Shift+Click to select more than one river, Control+Click to trace downstream for profile."
            m_name = m_category + "_" + m_caption 'unique Id

            m_toolTip = m_caption

            ' Configuration has to be loaded before helpFileName is read on the next line.
            ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
            m_helpFile = ApConfig.helpFileName

            m_cursor = Cursors.Cross

            ' The icon comes from an embedded resource; if the stream cannot be found, the
            ' exception ends up in the silent Catch below.
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.FendeTo.RiverProfile.bmp"))


            ' Passing the window's own visibility re-applies its current state instead of toggling
            ' it.
            m_pDockWin.Show(m_pDockWin.IsVisible)

        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Dim starttime As Long = DateTime.Now.Ticks

        Try

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            Dim b_isDocumentSaved As Boolean


            ' An unsaved document stops the tool before any layer work.
            b_isDocumentSaved = m_utilsGen.IsDocumentSaved(m_app, "", Me.m_caption, False)

            If Not b_isDocumentSaved Then
                Dim errStr As String
                ' The message "20000" acts as a marker: the Catch compares against it and stays
                ' silent, so this exit shows nothing further.
                errStr = CStr(20000)
                Dim appEx As New ApplicationException(errStr)
                Throw appEx
            End If


            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor
            m_mousecursor.SetCursor(2)


            ' m_progMgr must be set here because the form's init and FindLayers both use it.
            m_progMgr = ApConfigWork.apProgMgr
            m_utilsGen = m_progMgr.pUtils

            ' The form is initialised only once per tool instance, so later clicks keep the search
            ' tolerance passed at this first init.
            If m_frmProfileWin Is Nothing Then
                m_frmProfileWin = m_pDockWin.UserData
                m_frmProfileWin.init(m_progMgr, m_doc.SearchTolerance)
            End If

            ' Configuration is read only while the tag is empty. With no ProfileDEM entry, both
            ' checks leave it empty and the next block falls back to "HydroDEM".
            If k_ProfileDEM = "" Then
                k_ProfileDEM = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, c_ToolName, "ProfileDEM", "", "")
            End If
            If k_ProfileDEM = "" Then
                'Default Hydro DEM
                k_ProfileDEM = "HydroDEM"
            End If

            ' Flags are reset so VerifyLayers recomputes them from scratch, and the form receives
            ' the result of the full check.
            bELayersOk = False
            Me.bAllLayersOk = False
            VerifyLayers()
            m_frmProfileWin.bAllLayersOK = Me.bAllLayersOk

            If m_helpTopic = "" Then
                m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, c_ToolName, ApConfigWork.apProgMgr.GetResString(102), "", "")

            End If
            m_helpTopic = IIf(m_helpTopic = "", Me.m_caption, m_helpTopic)
            m_helpTopic = "River Profile"

            ' The window is docked and shown only when hidden, so a visible window keeps its
            ' position.
            If Not m_pDockWin.IsVisible Then
                m_pDockWin.Dock(16)
                m_pDockWin.Show(True)
            End If
            Exit Sub

        Catch ex As Exception
            ' The marker exception ends the click silently; every other error is shown and logged.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) = 0 Then
            Else
                MsgBox(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.Information, Me.m_caption)
                ApConfig.Write2Log(Me.GetType.ToString & ", " & ex.ToString, True, starttime)
            End If
        Finally
            ' And -1 keeps every bit, so completion is logged whenever the debug level is nonzero.
            If (ApConfig.ProgDebugLevel And -1) <> 0 Then ApConfig.Write2Log(Me.GetType.ToString & " completed.", True, starttime)
        End Try
    End Sub


    ''' <summary>
    ''' Dropping the layer set makes the next VerifyLayers call build a fresh one through
    ''' FindLayers.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean

        m_apLayers = Nothing
        Return True 'Deactivate
    End Function
    ''' <summary>
    ''' Returns FindLayers' codes (0 success, 1 cancelled, 2 error) and 0 when no code is assigned.
    ''' As side effects it sets bELayersOk once the river and DEM layers are bound, and bAllLayersOk
    ''' once the full check passes.
    ''' </summary>
    Private Function VerifyLayers() As Integer


        Dim starttime As Long = DateTime.Now.Ticks
        Dim b As Boolean
        Dim bRet As Boolean

        bRet = True

        Try

            ' Fast path: the cached set passes the full check, so both flags are set and the jump
            ' returns 0 because the function value was never assigned.
            b = ApConfig.allLayersOk(m_apLayers, s)
            If b Then
                bELayersOk = True
                Me.bAllLayersOk = True
                GoTo procexit
            End If
            If Not b Then
                ' No cached set: build one, then retry the full check, falling back to the basic
                ' river/DEM check if it still fails.
                If m_apLayers Is Nothing Then
                    VerifyLayers = FindLayers(m_apLayers, 1)
                    If VerifyLayers = 0 Then
                        b = ApConfig.allLayersOk(m_apLayers, s)
                        If b Then
                            bELayersOk = True
                            bAllLayersOk = True
                        Else
                            bELayersOk = Me.BasicLayersOK(m_apLayers)
                        End If
                    End If
                Else
                    ' A cached set that lacks the river or DEM layer is rebuilt. One that has them
                    ' is kept, and only bELayersOk is set while bAllLayersOk stays False.
                    bRet = BasicLayersOK(m_apLayers)
                    If Not bRet Then
                        VerifyLayers = FindLayers(m_apLayers, 1)
                        If VerifyLayers = 0 Then
                            b = ApConfig.allLayersOk(m_apLayers, s)
                            If b Then
                                bELayersOk = True
                                bAllLayersOk = True
                            Else
                                bELayersOk = BasicLayersOK(m_apLayers)
                            End If
                        End If
                    Else
                        bELayersOk = True
                        VerifyLayers = 0
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception yields code 2, which OnMouseUp reports as layers not set up.
            b = False
            VerifyLayers = 2    'layers are not properly setup
            ApConfig.Write2Log(Me.GetType.ToString & ", " & ex.ToString, True, starttime)
        End Try

procexit:
        Return VerifyLayers
    End Function

    ''' <summary>
    ''' True only when both the "Line2Profile" tag and the DEM tag exist in the set and are bound to
    ''' a map layer. The parameter shadows the field of the same name.
    ''' </summary>
    Private Function BasicLayersOK(ByVal m_ApLayers As ESRI.PRIREFEN.ApFramework.ApLayers) As Boolean
        Dim bRet As Boolean = True

        Try


            Dim pApLayer As ESRI.PRIREFEN.ApFramework.ApLayer

            pApLayer = m_ApLayers.GetApLayerByTagName("Line2Profile")
            If Not (pApLayer Is Nothing) Then
                If (pApLayer.pLayer Is Nothing) Then
                    bRet = False
                End If
            Else
                bRet = False
            End If
            ' The DEM is checked only if the river layer passed.
            If bRet = True Then
                pApLayer = m_ApLayers.GetApLayerByTagName(k_ProfileDEM)
                If Not (pApLayer Is Nothing) Then
                    If (pApLayer.pLayer Is Nothing) Then
                        bRet = False
                    End If
                Else
                    bRet = False
                End If
            End If
        Catch ex As Exception
            ' Any exception gives False; for example, a set that is Nothing raises a null
            ' reference here.
            bRet = False
        End Try

        BasicLayersOK = bRet
    End Function
    ''' <summary>
    ''' Builds a fresh set of layer definitions and asks the program manager to bind them to map
    ''' layers. Because the set is ByRef, the caller's field is replaced, and it is left Nothing
    ''' when binding fails.
    ''' </summary>
    Private Function FindLayers(ByRef m_apLayers As ESRI.PRIREFEN.ApFramework.ApLayers, _
                                Optional ByVal verbose As Integer = 1) As Integer
        'returns 0 if successful
        '1 if user cancels out of routine
        '2 if there is an error

        Dim iDebugLevel As Integer = IIf(ApConfig.ProgDebugLevel = 0, 0, 1)

        Dim iReturn As Integer = 0

        Try

            ' The new set replaces the previous one before binding, even if binding later fails.
            m_apLayers = New ESRI.PRIREFEN.ApFramework.ApLayers

            Dim pApLayer As ApLayer
            'Key layers
            pApLayer = m_apLayers.Create("Line2Profile", True, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApLayerPreExist, Nothing, esriGeometryType.esriGeometryPolyline)


            ' River fields come from HMSFunctions, and each has MustExist set to 2 before the
            ' field set is attached to the river layer.
            Dim pApfields As ApFields = HMSFunctions.GetRiverFieldsForSplitting()
            Dim cstmFld As ApField
            For Each cstmFld In pApfields.Values
                cstmFld.MustExist = 2
            Next
            pApLayer.Fields = pApfields
            m_apLayers.Add(pApLayer, pApLayer.TagName)


            pApLayer = m_apLayers.Create(k_ProfileDEM, True, ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApLayerPreExist)
            m_apLayers.Add(pApLayer, pApLayer.TagName)

            ' This and the following four layers are marked AllowNull, while the river and DEM
            ' layers, which BasicLayersOK requires, are not.
            pApLayer = m_apLayers.Create("FlowDirGrid", True, ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApLayerPreExist)
            pApLayer.AllowNull = True
            m_apLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = m_apLayers.Create("FlowAccGrid", True, ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApLayerPreExist)
            pApLayer.AllowNull = True
            m_apLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = m_apLayers.Create("StreamLink", True, ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApLayerPreExist)
            pApLayer.AllowNull = True
            m_apLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = m_apLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApLayerPreExist)
            pApLayer.AllowNull = True
            m_apLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = m_apLayers.Create("Subbasin", True, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApLayerPreExist)
            pApLayer.AllowNull = True
            m_apLayers.Add(pApLayer, pApLayer.TagName)

            pApfields = New ApFields
            Dim pApField As ApField
            pApField = pApfields.Create("HIDORG", ApField.ApFieldMustExist.ApMustExistAddDataOK, esriFieldType.esriFieldTypeInteger, "HIDORG", "HIDORG", 8, 0, "HIDORG")
            pApfields.Add(pApField, pApField.TagName)
            pApField = pApfields.Create("HIDNEW", ApField.ApFieldMustExist.ApMustExistAddDataOK, esriFieldType.esriFieldTypeInteger, "HIDNEW", "HIDNEW", 8, 0, "HIDNEW")
            pApfields.Add(pApField, pApField.TagName)
            pApField = pApfields.Create("STATUS", ApField.ApFieldMustExist.ApMustExistAddDataOK, esriFieldType.esriFieldTypeInteger, "STATUS", "STATUS", 4, 0, "STATUS")
            pApfields.Add(pApField, pApField.TagName)
            pApField = pApfields.Create("DATETIME", ApField.ApFieldMustExist.ApMustExistAddDataOK, esriFieldType.esriFieldTypeString, "DATETIME", "DATETIME", 24, 0, "DATETIME")
            pApfields.Add(pApField, pApField.TagName)

            ' Each parameter is keyed by a resource string, so the keys come from the program
            ' manager, not literals.
            Dim h_Params As New dCollection

            h_Params.Add(Me.m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apFuncDesc))
            ' The help link anchor is the trimmed help topic with spaces replaced by underscores;
            ' "River Profile" becomes "River_Profile".
            h_Params.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), m_progMgr.GetResString(ApConfigWork.ApKeyConstants.apFullHelpTopic))
            h_Params.Add(m_helpTopic, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpTopic))
            ' Whatever the caller passes, the lookup is requested with verbose 0.
            verbose = 0 'Silent
            h_Params.Add(verbose, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.apVerbose))
            h_Params.Add(m_map.Name, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.apMapName))
            h_Params.Add(HMSConfig.HMSConfigNodeName, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.apExtensionName))
            h_Params.Add(1, ApConfigWork.K_VerifyWhenNull)


            Dim pDC As dCollection
            ' The returned collection holds the bound layer set under "0" and, when binding fails,
            ' an error object under "1".
            pDC = m_progMgr.GetApLayersByCollection(m_apLayers, h_Params)
            m_apLayers = pDC.GetValue(CStr(0))
            If m_apLayers Is Nothing Then
                Dim pApErr As ApError = pDC.GetValue(CStr(1))
                If Not (pApErr Is Nothing) Then
                    ' An error message of "20000" is treated as cancellation (code 1). Any other
                    ' error is thrown and becomes code 2 in the Catch.
                    If pApErr.Message = CStr(20000) Then
                        iReturn = 1 'user cancels out
                    Else
                        Throw New ApplicationException(pApErr.GetErrMsg)
                    End If
                Else
                    ' No layer set and no error object also counts as a general error.
                    Throw New ApplicationException("")
                End If
            End If
        Catch ex As Exception
            iReturn = 2 'General Error

        End Try

        Return iReturn

    End Function
    ''' <summary>
    ''' Shift carries the key state: 1 for Shift (build an ordered multi-river profile from the
    ''' selection) and 2 for Ctrl (trace downstream). Any other value profiles just the clicked
    ''' river.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim starttime As Long = DateTime.Now.Ticks
        Dim dDefaultValue As Double = -1
        Dim iapError As ApplicationException = Nothing
        Dim pFselection As IFeatureSelection = Nothing
        Dim pFCur As IFeatureCursor = Nothing
        Dim pFCur2 As IFeatureCursor = Nothing

        Try

            Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)


            Dim pLayer As IFeatureLayer
            Dim pFClass As IFeatureClass
            Dim pRaster As IRaster
            Dim b As Boolean = False
            Dim bDocSaved As Boolean
            Dim sTmp As String
            Dim retval As Integer
            Dim dSnapTolerance As Double

            Dim pApLayer As ApLayer
            Dim pApLayer2 As ApLayer
            ' Same saved-document marker as in OnClick, so an unsaved document ends the click
            ' silently.
            bDocSaved = m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False)
            If Not bDocSaved Then
                sTmp = CStr(20000)
                iapError = New ApplicationException(sTmp)
                Throw iapError
            End If
            dSnapTolerance = m_doc.SearchTolerance
            ' Layers are re-verified only while the basic layers are not known to be good. Code 2,
            ' or code 0 without river and DEM, shows the setup message; code 1 (cancelled) exits
            ' silently through the marker.
            If Not bELayersOk Then
                retval = VerifyLayers()
                If retval = 2 OrElse (retval = 0 AndAlso Not bELayersOk) Then
                    ApConfigBasic.ShowMsg("Layers (River, DEM) needed for river profiling are not properly setup.")
                    Exit Sub
                ElseIf retval = 1 Then
                    sTmp = CStr(20000)
                    iapError = New ApplicationException(sTmp)
                    Throw iapError
                End If
            End If

            ' Both lookups rely on a bound set; a failure here surfaces through the Catch as a
            ' general message.
            pApLayer = m_apLayers.GetApLayerByTagName("Line2Profile")
            pApLayer2 = m_apLayers.GetApLayerByTagName(k_ProfileDEM)

            pLayer = pApLayer.pLayer
            pFClass = pLayer.FeatureClass
            Dim pRastLayer As IRasterLayer
            pRastLayer = pApLayer2.pLayer
            pRaster = pRastLayer.Raster

            Dim pMxApp As IMxApplication
            pMxApp = m_app
            Dim pDisp As ESRI.ArcGIS.Display.IScreenDisplay
            pDisp = pMxApp.Display.FocusScreen
            Dim pDisplayTrans2 As IDisplayTransformation
            pDisplayTrans2 = pDisp.DisplayTransformation

            Dim pPoint As IPoint
            Dim pTopo As ITopologicalOperator
            Dim pGeometry As IGeometry
            Dim pFeat As IFeature

            ' The click pixel is converted to map coordinates and buffered by the document's
            ' search tolerance, so any river intersecting that circle is a hit.
            pPoint = pDisplayTrans2.ToMapPoint(X, Y)
            pTopo = pPoint
            pGeometry = pTopo.Buffer(dSnapTolerance)
            Dim pSFclass As New SpatialFilter

            pSFclass.Geometry = pGeometry
            pSFclass.GeometryField = pFClass.ShapeFieldName
            pSFclass.spatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            pFCur = pFClass.Search(pSFclass, False)
            ' When several rivers fall inside the buffer, only the first feature returned by the
            ' cursor is used.
            pFeat = pFCur.NextFeature
            Dim htRiverFeatures As Hashtable
            Dim htRiverFeaturesSp As Hashtable
            Dim htValueOrderSp As Hashtable
            Dim hp3D As Hashtable
            Dim hp3D_Len As Hashtable
            Dim iOrder As Integer
            Dim de As DictionaryEntry
            Dim selSet As ISelectionSet
            If Not pFeat Is Nothing Then
                pFselection = pLayer

                htRiverFeatures = New Hashtable
                htValueOrderSp = New Hashtable
                htRiverFeaturesSp = New Hashtable
                hp3D = New Hashtable
                hp3D_Len = New Hashtable

                ' In both modes the clicked river is added to the layer's selection first.
                If Shift = 1 Or Shift = 2 Then
                    pFselection.Add(pFeat)

                    If Shift = 1 Then
                        'Get the selected rivers and put them in order
                        selSet = pFselection.SelectionSet
                        ' The whole selection is read, including rivers picked on earlier clicks.
                        ' Duplicates by OID are skipped, and each order starts at -1 until
                        ' computed.
                        selSet.Search(Nothing, False, pFCur2)
                        Dim pFeat2 As IFeature
                        pFeat2 = pFCur2.NextFeature
                        While Not pFeat2 Is Nothing
                            If Not htRiverFeaturesSp.ContainsKey(pFeat2.OID) Then
                                htRiverFeaturesSp.Add(pFeat2.OID, pFeat2)  ' all selected features
                                htValueOrderSp.Add(pFeat2.OID, -1)
                            Else
                                ' already in hashtable
                            End If
                            pFeat2 = pFCur2.NextFeature
                        End While

                        Dim maxOrder As Integer
                        ' Orders are derived from the NEXTDOWNID/HYDROID links among the selected
                        ' rivers, and maxOrder returns the highest order found.
                        b = ApFunctions.getRiverOrdersViaNextDownID(htRiverFeaturesSp, htValueOrderSp, _
                                                                    "NEXTDOWNID", "HYDROID", 50, maxOrder)

                        If b = True Then
                            Try
                                ' Scanning orders 0 to maxOrder puts the polylines into hp3D keyed
                                ' by order. For example, three connected rivers with orders 0, 1
                                ' and 2 give keys 0, 1, 2; two rivers sharing an order make
                                ' hp3D.Add throw a duplicate key, which leads to the branch
                                ' message.
                                For k As Integer = 0 To maxOrder
                                    For Each de In htValueOrderSp
                                        If CType(de.Value, Integer) = k Then
                                            pFeat = htRiverFeaturesSp.Item(de.Key)
                                            htRiverFeatures.Add(pFeat.OID, pFeat)
                                            hp3D.Add(k, pFeat.Shape)
                                        Else
                                            'do nothing
                                        End If
                                    Next
                                Next
                                ' Jumps to label 0 to build the profile from the ordered set.
                                GoTo 0
                            Catch ex As Exception
                                ApConfigBasic.ShowMsg("Make sure the selected rivers are connected and without branches.", MsgBoxStyle.Information, "River Profiling Tool")
                                ' The "HANDLEDERR" marker tells the outer Catch that a message was
                                ' already shown.
                                iapError = New ApplicationException("HANDLEDERR")
                                Throw iapError
                            End Try
                        End If

                        htRiverFeatures = htRiverFeaturesSp
                    Else
                        'Trace downstream and get all rivers in proper order
                        iOrder = 0
                        ' In the trace branch, rivers are keyed by trace order, not by OID as in
                        ' the other branches.
                        htRiverFeatures.Add(iOrder, pFeat)
                        hp3D.Add(iOrder, pFeat.Shape)

                        b = HMSFunctions.TracingViaNextDownID(m_progMgr, pFeat, htRiverFeatures, hp3D, _
                                                              pFClass, iOrder, "NEXTDOWNID", "HYDROID", True, False)

                        ' The selection is replaced by the traced rivers, so the map highlights
                        ' the traced path.
                        pFselection.Clear()
                        For Each de In htRiverFeatures
                            pFeat = de.Value
                            pFselection.Add(pFeat)
                        Next
                    End If
                Else
                    ' A plain click profiles just this river as order 0 and makes it the only
                    ' selected feature.
                    htRiverFeatures.Add(pFeat.OID, pFeat)
                    Dim polyLine As IPolyline
                    polyLine = pFeat.Shape
                    hp3D.Add(0, polyLine)
                    pFselection.Clear()
                    pFselection.Add(pFeat)
                End If
0:
                hp3D_Len = New Hashtable

                ' The order-keyed polylines are sampled against the DEM raster with -1 as the
                ' default value, and the results are written into hp3D_Len.
                b = HMSFunctions.Get3DPolylinesIndex(hp3D, hp3D_Len, m_progMgr, pRastLayer, dDefaultValue)

                Dim pPointCol As IPointCollection
                Dim pPCol As IPointCollection

                If b = True Then
                    ' Point collections are built only when sampling succeeded. Otherwise
                    ' pPointCol stays Nothing and the form is not updated.
                    HMSFunctions.GetLengthPointsIndex(hp3D_Len, pPointCol, pPCol)
                End If

                If Not pPointCol Is Nothing Then
                    If pPointCol.PointCount > 0 Then
                        m_frmProfileWin.setPoints(pPointCol, pPCol, m_apLayers, pFClass)
                    End If
                End If
            End If '(pFeat not nothing)
            ' The view is refreshed and the window shown even when no river lay near the click.
            m_activeview.Refresh()
            If Not m_pDockWin.IsVisible Then
                m_pDockWin.Show(True)
            End If

            Exit Sub

        Catch ex As Exception
            Dim bHandledErr As Boolean = False
            ' Both markers, "20000" and "HANDLEDERR", suppress the message and log entry.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) = 0 Then
                bHandledErr = True
            End If
            If Not (iapError Is Nothing) Then
                If iapError.Message = "HANDLEDERR" Then
                    bHandledErr = True
                End If
            End If
            If Not bHandledErr Then
                ApConfigBasic.ShowMsg(ex.Message, MsgBoxStyle.Information, Me.m_caption)
                ApConfig.Write2Log(Me.GetType.ToString & ", " & ex.ToString, True, starttime)
            End If

        Finally
            ' The cursors are COM objects released explicitly on every exit path, including the
            ' early Exit Sub calls.
            If Not pFselection Is Nothing Then
                pFselection = Nothing
            End If
            If Not pFCur2 Is Nothing Then
                Marshal.ReleaseComObject(pFCur2)
                pFCur2 = Nothing
            End If

            If Not pFCur Is Nothing Then
                Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
        End Try
    End Sub

#End Region

End Class
