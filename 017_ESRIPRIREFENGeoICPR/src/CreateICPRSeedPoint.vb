' Implements an ArcMap tool that places one ICPR seed point where the user clicks, snapped onto a
' HydroJunction or a HydroEdge depending on the seed point type picked in a list. A left click
' first makes sure the HydroJunction, HydroEdge and ICPRSeedPoint layers are resolved through the
' ApFramework program manager, building that layer set on the first use. It then converts the
' screen position to map coordinates, checks the hit junction's attributes against the chosen
' type, and moves the point onto the feature. Inside an edit session it deletes any seed points
' near the click and stores a new one with a fresh HydroID, a name and the type. OnClick must run
' before any click, because it sets the map, view and help topic that the later steps read.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesGDB

''' <summary>
''' COM-visible ArcMap tool; the base tool class supplies the cursor, bitmap and caption plumbing
''' that the constructor fills in.
''' </summary>
<ComClass(CreateICPRSeedPoint.ClassId, CreateICPRSeedPoint.InterfaceId, CreateICPRSeedPoint.EventsId)> _
Public Class CreateICPRSeedPoint
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs identify the COM class, interface and events, so the tool's registration
    ''' in ArcMap depends on them staying unchanged.
    ''' </summary>
    Public Const ClassId As String = "f451cee9-644e-47f1-aa83-27785df80f63"
    Public Const InterfaceId As String = "0ceac81a-1d56-4c0c-adc2-f338acb8b1f1"
    Public Const EventsId As String = "684c59a0-43ee-4882-a2ed-a6e053f0cdf9"
#End Region

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Dim m_apConfigGeoICPR As ApConfigGeoICPR
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' Starts as the clicked map location and is overwritten by the snapped location before the
    ''' feature is stored.
    ''' </summary>
    Private m_point As ESRI.ArcGIS.Geometry.IPoint
    ''' <summary>
    ''' Stays Nothing until CreateICPRSeedPointsWp resolves the layers, and is set back to Nothing
    ''' when that resolution fails.
    ''' </summary>
    Private m_apLayers As ApLayers
    Private m_helpTopic As String
    ''' <summary>
    ''' Editor snapping environment taken from the framework in OnCreate; it applies the user's
    ''' snapping settings to the final point.
    ''' </summary>
    Dim m_snapEnv As ISnapEnvironment

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Adds the tool to the ArcMap command category at COM registration so it appears in the
    ''' customize dialog.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Register
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        'Unregister
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Sets the caption, category, tooltip and bitmap; a missing embedded bitmap resource is
    ''' reported as a warning instead of breaking construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Create ICPR Seed Points"
            m_category = "GeoICPR"  'localizable text
            m_message = "Create ICPR Seed Points"
            m_toolTip = "Create ICPR Seed Points" 'localizable text
            m_name = "CreateICPRSeedPoints"   'unique id, non-localizable (e.g. "MyCategory_MyCommand")

            'load bitmap 
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.GeoICPR.SeedPoint.bmp"))
            m_cursor = System.Windows.Forms.Cursors.Cross

        Catch ex As Exception
            MsgBox("ESRI.PRIREFEN.GeoICPR.SeedPoint construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Stores the application and document only when hosted by ArcMap; under any other hook m_app
    ''' stays Nothing and later calls will fail.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_snapEnv = ApConfigWork.Editor
            End If
        Catch ex As Exception
            MsgBox("ApTool creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on each activation so the tool follows whichever map currently has focus, and prepares
    ''' the help topic that CreateICPRSeedPointsWp hands to the progressor.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_mousecursor = New MouseCursor
            ' The focus map is cast to its active view, which the worker refreshes after every
            ' attempt.
            m_activeview = m_map

            'Help
            m_helpFile = ApConfig.helpFileName
            m_helpTopic = m_caption
            ' The caption is turned into a help topic by the framework's helper, so renaming the
            ' caption changes the topic.
            m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
        Catch ex As Exception
            ApConfigBasic.ShowMsg(m_caption & " activation failure:" & vbCrLf & Me.GetType().ToString & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Tooltip() As String
        Get
            Return "Click to create ICPR Seed Points"
        End Get
    End Property

    Public Overrides ReadOnly Property Message() As String
        Get
            Return "Click to create ICPR Seed Points"
        End Get
    End Property

    ''' <summary>
    ''' Handles only the left button (Button = 1); other buttons do nothing.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            Dim isOk As Boolean = False
            Dim msgOk As String = Nothing
            Dim msgReturn As String = Nothing
            If Button = 1 Then 'Left Mouse
                ' On the first click m_apLayers is Nothing, so this check fails and the layer set
                ' is built below; later clicks reuse the resolved set.
                isOk = ApConfig.allLayersOk(m_apLayers, msgOk)
                If Not isOk Then
                    ' Builds and resolves the layer set; if the user cancels or resolution fails,
                    ' m_apLayers ends up Nothing and the click is dropped quietly.
                    CreateICPRSeedPointsWp(1)
                    If m_apLayers Is Nothing Then
                        isOk = False
                        Exit Sub
                    End If
                    isOk = ApConfig.allLayersOk(m_apLayers, msgOk)
                End If
                If Not isOk Then
                    MsgBox(msgOk)
                    Exit Sub
                End If
                ' Uses the focus screen's display transformation so the pixel position lands in
                ' the map's own coordinate system.
                Dim pDisplayTransformation As IDisplayTransformation = CType(m_app, IMxApplication).Display.FocusScreen.DisplayTransformation
                m_point = pDisplayTransformation.ToMapPoint(X, Y)
                ' The worker returns an empty result on success, so a message box appears only for
                ' a rejected placement or a caught error.
                If CreateICPRSeedPointsWk(m_apLayers, m_caption, msgReturn) <> "" Then
                    MsgBox(msgReturn, MsgBoxStyle.Information, m_caption)
                End If
            End If
        Catch ex As Exception
            ' A message of exactly "20000" marks a cancelled operation and is not shown; the
            ' comparison ignores case.
            If StrComp(ex.Message, "20000", vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Describes the three layers the tool needs, then asks the program manager to match them to
    ''' map layers. The outcome is written to m_apLayers rather than returned.
    ''' </summary>
    Private Function CreateICPRSeedPointsWp(ByVal silent As Integer) As Long
        Try
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Function
            End If
            m_apLayers = New ApLayers
            Dim msg As String
            Dim apLayer As ApLayer
            Dim apFields As ApFields
            Dim apField As ApField

            ' HydroJunction must already exist and must carry HYDRAULIC_TYPE_DESC and FTYPE,
            ' because the worker validates seed points against both fields.
            apLayer = m_apLayers.Create("HydroJunction", True, ApLayer.ApLayerType.eTagOnly, ApLayer.ApLayerCreation.eNoCreate, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            apFields = apLayer.Fields
            apField = apFields.Create("HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.eMustExist, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("FTYPE", ApField.ApFieldMustExist.eMustExist, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            m_apLayers.Add(apLayer, apLayer.TagName)

            ' HydroEdge is needed only for CHANNEL seed points, which are projected onto an edge;
            ' no fields are required from it.
            apLayer = m_apLayers.Create("HydroEdge", True, ApLayer.ApLayerType.eTagOnly, ApLayer.ApLayerCreation.eNotSet, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            m_apLayers.Add(apLayer, apLayer.TagName)

            ' ICPRSeedPoint may be created as a new geodatabase feature class, and its HYDROID,
            ' NAME and TYPE fields are allowed to be missing beforehand.
            apLayer = m_apLayers.Create("ICPRSeedPoint", False, ApLayer.ApLayerType.eTagOnly, ApLayer.ApLayerCreation.eNewGDBFClass, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.eMayExist, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("NAME", ApField.ApFieldMustExist.eMayExist, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("TYPE", ApField.ApFieldMustExist.eMayExist, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            m_apLayers.Add(apLayer, apLayer.TagName)

            ' Progressor settings are keyed by resource strings from the program manager: label,
            ' help file, help topic, minimum, map name and config node.
            Dim apCollection As dCollection = New dCollection
            apCollection.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyProgressorLabel))
            apCollection.Add(ApConfig.AppPath & ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyProgressorHelpFile))
            apCollection.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyProgressorHelpTopic))
            apCollection.Add(0, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyProgressorMin))
            apCollection.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyProgressorMap))
            apCollection.Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyProgressorConfigXML))
            ' The returned collection holds the resolved layers at index 0 and, when resolution
            ' fails, an ApError at index 1.
            apCollection = ApConfigWork.apProgMgr.GetApLayersByCollection(m_apLayers, apCollection)
            If apCollection Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(msg)
            End If
            m_apLayers = apCollection.GetValue(0)
            If m_apLayers Is Nothing Then
                Dim apError As ApError = CType(apCollection.GetValue(1), ApError)
                If Not apError Is Nothing Then
                    m_apLayers = Nothing
                    msg = "Problem with input themes.  Operation cancelled!"
                    ' An error whose message is "20000" is treated as a cancel and raises nothing;
                    ' m_apLayers stays Nothing, so the caller stops without a message.
                    If apError.Message <> "20000" Then
                        msg = apError.ToString & " " & msg
                        Throw New ApplicationException(msg)
                    End If
                End If
            Else
                ' A resolved but empty layer set counts as a failure, just like a missing one.
                If m_apLayers.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(msg)
                End If
            End If
        Catch ex As Exception
            ' Every failure here ends in a message box; the caller learns of it only by finding
            ' m_apLayers Nothing or invalid.
            MsgBox(ex.Message, MsgBoxStyle.Information, "CreateICPRSeedPointsWp")
        End Try
    End Function

    ''' <summary>
    ''' Validates and snaps m_point for the selected seed point type, then writes one seed point
    ''' feature. Returns the message text on rejection, "20003" on an exception (with the details in
    ''' msgReturn), and an empty value on success.
    ''' </summary>
    Function CreateICPRSeedPointsWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As String
        Dim pFeatCls_ICPRSeedPoint As IFeatureClass = Nothing
        Dim pTable_ICPRSeedPoint As ITable = Nothing
        Dim pFeatCls_hydrojct As IFeatureClass = Nothing
        Dim pFeatCls_hydroedge As IFeatureClass = Nothing
        Dim pFtrCursor_hydroJunction As IFeatureCursor = Nothing
        Dim pFtrCursor_hydroEdge As IFeatureCursor = Nothing
        Dim pTopoOp As ITopologicalOperator = Nothing
        Dim pGPUtilities As IGPUtilities2 = Nothing
        Dim editSessionOpen As Boolean = False
        Try
            pGPUtilities = New GPUtilitiesClass
            Dim apLayer As ApLayer
            ' The seed layer is read from m_apLayers while the other two come from the parameter;
            ' the caller passes m_apLayers, so all three come from the same set.
            apLayer = m_apLayers.GetApLayerByTagName("ICPRSeedPoint")
            pFeatCls_ICPRSeedPoint = CType(apLayer.pLayer, IFeatureLayer).FeatureClass
            ' Refreshes the field indexes against the live feature class so the .index values used
            ' when reading and writing attributes are correct.
            apLayer.Fields.UpdateFieldsIndex(pFeatCls_ICPRSeedPoint)
            Dim ICPRSeedPointFldHydroID As ApField
            Dim ICPRSeedPointFldName As ApField
            Dim ICPRSeedPointFldType As ApField
            ICPRSeedPointFldHydroID = apLayer.Fields.GetApFieldByTagName("HYDROID")
            ICPRSeedPointFldName = apLayer.Fields.GetApFieldByTagName("NAME")
            ICPRSeedPointFldType = apLayer.Fields.GetApFieldByTagName("TYPE")

            apLayer = apLayers.GetApLayerByTagName("HydroJunction")
            pFeatCls_hydrojct = CType(apLayer.pLayer, IFeatureLayer).FeatureClass
            apLayer.Fields.UpdateFieldsIndex(pFeatCls_hydrojct)
            Dim HydroJunctionFldHydraulicTypeDesc As ApField
            Dim HydroJunctionFldFType As ApField
            HydroJunctionFldHydraulicTypeDesc = apLayer.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC")
            HydroJunctionFldFType = apLayer.Fields.GetApFieldByTagName("FTYPE")

            apLayer = apLayers.GetApLayerByTagName("HydroEdge")
            pFeatCls_hydroedge = CType(apLayer.pLayer, IFeatureLayer).FeatureClass
            apLayer.Fields.UpdateFieldsIndex(pFeatCls_hydroedge)

            ' The document search tolerance is in map units, so a tolerance of 5 buffers the click
            ' into a circle of radius 5 map units for the hit test.
            Dim searchTolerance As Double = m_doc.SearchTolerance
            pTopoOp = m_point
            Dim pGeo As IGeometry = pTopoOp.Buffer(searchTolerance)

            ' The seed point type comes from the combo box on the shared seed point list form, so
            ' that form must be loaded before the tool is used.
            Dim seedPointType As String = ApConfigGeoICPR.FRM_ICPRSEEDPOINTLIST.cboICPRSeedPoint.Text
            ' These six types must sit on a HydroJunction; CHANNEL is projected onto a HydroEdge;
            ' any other type keeps the raw click location.
            If seedPointType = "STAGE/AREA" Or _
                seedPointType = "STAGE/VOLUME" Or _
                seedPointType = "WEIR" Or _
                seedPointType = "MANHOLE" Or _
                seedPointType = "BARREL" Or _
                seedPointType = "BRIDGE" Then
                'querying for the seed point snapping junctions, if multiple junctions are found, use the first in the list
                Dim pTotalHits As Long = Nothing

                pFtrCursor_hydroJunction = GDBHelper.SpatialQuery(pFeatCls_hydrojct, pGeo, esriSpatialRelEnum.esriSpatialRelIntersects, pTotalHits, msgReturn)

                ' Only the first junction from the cursor is used, even when the buffer hits
                ' several.
                Dim pFtr_hydroJunction As IFeature = pFtrCursor_hydroJunction.NextFeature
                If pFtr_hydroJunction Is Nothing Then
                    msgReturn = "No HydroJunction found at the clicked location. Click on a HydroJunction and try again!"
                    Return msgReturn
                End If
                ' The cursor is released here, once the first feature is in hand; the Finally
                ' block covers the early returns above.
                If Not pFtrCursor_hydroJunction Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFtrCursor_hydroJunction)
                    pFtrCursor_hydroJunction = Nothing
                End If

                Dim pValHYDRAULICTYPEDESC As Object = pFtr_hydroJunction.Value(HydroJunctionFldHydraulicTypeDesc.index)
                Dim pValFTYPE As Object = pFtr_hydroJunction.Value(HydroJunctionFldFType.index)
                Dim isPYDItypeMissing As Boolean = False
                ' A null HYDRAULIC_TYPE_DESC, or "NONE" in any letter case, counts as missing,
                ' which lets the storage types fall back to FTYPE.
                If IsDBNull(pValHYDRAULICTYPEDESC) Then
                    isPYDItypeMissing = True
                ElseIf StrComp(pValHYDRAULICTYPEDESC, "NONE", vbTextCompare) = 0 Then
                    isPYDItypeMissing = True
                End If

                ' Storage types accept either HYDRAULIC_TYPE_DESC = STOR or, when that is missing,
                ' FTYPE = Sink Node; for example, a junction with NONE and Sink Node passes.
                If seedPointType = "STAGE/AREA" Or _
                    seedPointType = "STAGE/VOLUME" Then
                    If isPYDItypeMissing Then
                        If IsDBNull(pValFTYPE) Then
                            msgReturn = "No HydroJunction found with " & HydroJunctionFldHydraulicTypeDesc.Name & " or " & HydroJunctionFldFType.Name & " valid value!"
                            Return msgReturn
                        Else
                            If StrComp(pValFTYPE, "Sink Node", vbTextCompare) <> 0 Then
                                msgReturn = "STAGE/AREA and STAGE/VOLUME type seed point must snap to storage type HydroJunction!"
                                Return msgReturn
                            End If
                        End If
                    Else
                        If StrComp(pValHYDRAULICTYPEDESC, "STOR", vbTextCompare) <> 0 Then
                            msgReturn = "STAGE/AREA and STAGE/VOLUME type seed point must snap to storage type HydroJunction!"
                            Return msgReturn
                        End If
                    End If
                ElseIf seedPointType = "WEIR" Then
                    ' WEIR checks only FTYPE, which must be Boundary Node, and ignores
                    ' HYDRAULIC_TYPE_DESC.
                    If IsDBNull(pValFTYPE) Then
                        msgReturn = "No HydroJunction found with " & HydroJunctionFldFType.Name & " = Boundary Node"
                        Return msgReturn
                    Else
                        If StrComp(pValFTYPE, "Boundary Node", vbTextCompare) <> 0 Then
                            msgReturn = "WEIR type seed point must snap to a HydroJunction with " & HydroJunctionFldFType.Name & " = Boundary Node."
                            Return msgReturn
                        End If
                    End If
                ElseIf seedPointType = "BARREL" Then
                    ' BARREL, BRIDGE and MANHOLE each need a matching HYDRAULIC_TYPE_DESC code
                    ' (CULV, BRID or MAN), compared without regard to case, and have no FTYPE
                    ' fallback.
                    If isPYDItypeMissing Then
                        msgReturn = "No HydroJunction found with " & HydroJunctionFldHydraulicTypeDesc.Name & " = CULV"
                        Return msgReturn
                    Else
                        If StrComp(pValHYDRAULICTYPEDESC, "CULV", vbTextCompare) <> 0 Then
                            msgReturn = "BARREL type seed point must snap to a HydroJunction with " & HydroJunctionFldHydraulicTypeDesc.Name & " = CULV."
                            Return msgReturn
                        End If
                    End If
                ElseIf seedPointType = "BRIDGE" Then
                    If isPYDItypeMissing Then
                        msgReturn = "No HydroJunction found with " & HydroJunctionFldHydraulicTypeDesc.Name & " = BRID"
                        Return msgReturn
                    Else
                        If StrComp(pValHYDRAULICTYPEDESC, "BRID", vbTextCompare) <> 0 Then
                            msgReturn = "BRIDGE type seed point must snap to a HydroJunction with " & HydroJunctionFldHydraulicTypeDesc.Name & " = BRID."
                            Return msgReturn
                        End If
                    End If
                ElseIf seedPointType = "MANHOLE" Then
                    If isPYDItypeMissing Then
                        msgReturn = "No HydroJunction found with " & HydroJunctionFldHydraulicTypeDesc.Name & " = MAN."
                        Return msgReturn
                    Else
                        If StrComp(pValHYDRAULICTYPEDESC, "MAN", vbTextCompare) <> 0 Then
                            msgReturn = "MANHOLE type seed point must snap to a HydroJunction with " & HydroJunctionFldHydraulicTypeDesc.Name & " = MAN."
                            Return msgReturn
                        End If
                    End If
                End If

                ' Once validation passes, the seed point takes the junction's exact geometry, so
                ' it coincides with the junction.
                m_point = pFtr_hydroJunction.ShapeCopy
            ElseIf seedPointType = "CHANNEL" Then
                Dim pTotalHits As Long = Nothing
                ' For CHANNEL, the first HydroEdge that intersects the buffer is used.
                pFtrCursor_hydroEdge = GDBHelper.SpatialQuery(pFeatCls_hydroedge, pGeo, esriSpatialRelEnum.esriSpatialRelIntersects, pTotalHits, msgReturn)
                Dim pFtr_hydroEdge As IFeature = pFtrCursor_hydroEdge.NextFeature
                If pFtr_hydroEdge Is Nothing Then
                    msgReturn = "No HydroEdge found at the clicked location. Click on a HydroEdge and try again!"
                    Return msgReturn
                End If
                If Not pFtrCursor_hydroEdge Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFtrCursor_hydroEdge)
                    pFtrCursor_hydroEdge = Nothing
                End If
                Dim tmpCurve As ICurve = pFtr_hydroEdge.ShapeCopy
                Dim tmpPoint As IPoint = New PointClass
                Dim tmpDistAlongCurve As Double = 0
                Dim tmpDistFromCurve As Double = 0
                Dim tmpRightSide As Boolean = False
                ' Finds the point on the edge nearest the click without extending the curve;
                ' asRatio is True, so a click near the middle of the edge gives a distance-along
                ' of about 0.5.
                tmpCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, m_point, True, tmpPoint, tmpDistAlongCurve, tmpDistFromCurve, tmpRightSide)
                m_point = tmpPoint
            End If

            ' The NAME prefix defaults to "S" when the config has no entry for this type.
            Dim unexistType As String = "S"
            Dim cfg As ApProgworkMgr = ApConfigWork.apProgMgr
            cfg.LoadXml(ApConfig.AppPath & "ArcHydroTools.xml")
            Dim root As Xml.XmlNode = cfg.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ICPR", "SeedPoints", "", "")
            Dim i As Integer
            Dim xnKey As Xml.XmlNode
            ' Scans the ICPR SeedPoints node of the tool config for a child whose Name attribute
            ' matches the type exactly, with case mattering, and uses its Type attribute as the
            ' prefix.
            For i = 0 To root.ChildNodes.Count - 1
                xnKey = root.ChildNodes.Item(i)
                If StrComp(xnKey.Attributes.GetNamedItem("Name").Value, seedPointType, CompareMethod.Binary) = 0 Then
                    unexistType = xnKey.Attributes.GetNamedItem("Type").Value
                    Exit For
                End If
            Next
            Dim pDSet As IDataset = pFeatCls_ICPRSeedPoint
            Dim pWorkSpace As IWorkspace = pDSet.Workspace

            ' Makes sure the unique-ID tables exist in the seed layer's workspace before an ID is
            ' requested.
            cfg.CreateUniqueIdTables(pDSet.Workspace, 0, 1, "LAYERKEY", "HYDROID", "LAYERNAME", "")
            Dim uidGen As ApUniqueIDMgr.ApUIDGen
            If uidGen Is Nothing Then
                uidGen = CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen")
            End If
            Dim varUIDs As Double() = Nothing
            If Not uidGen Is Nothing Then
                ' Requests one HYDROID for this feature class; varUIDs(0) is read below without a
                ' check, so a failed request surfaces as an exception.
                uidGen.GetUniqueIDs(pDSet.Name, pFeatCls_ICPRSeedPoint, 1, varUIDs, "HYDROID", "", "")
            End If
            ' Edits from here on run inside the geoprocessing edit session; the flag lets the
            ' catch block close it.
            pGPUtilities.SetupEditSession(pFeatCls_ICPRSeedPoint)
            editSessionOpen = True

            'The following will snap the Point to the nearest edge as well based on the current snapping options
            'For seed point feature, searchRadius option we should better use the default value so it's consistent
            'with the user setting.
            m_snapEnv.SnapPoint(m_point)

            ' The delete filter reuses the buffer around the original click, so seed points within
            ' the search tolerance of the click are removed even when the new point was snapped
            ' elsewhere.
            Dim pSpatFilt_ICPRSeedPoint As ISpatialFilter
            pSpatFilt_ICPRSeedPoint = New SpatialFilter
            pSpatFilt_ICPRSeedPoint.Geometry = pGeo
            pSpatFilt_ICPRSeedPoint.GeometryField = "SHAPE"
            pSpatFilt_ICPRSeedPoint.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pTable_ICPRSeedPoint = pFeatCls_ICPRSeedPoint
            ' Any error from the delete is swallowed, so a failed delete does not stop the new
            ' point from being stored.
            Try
                pTable_ICPRSeedPoint.DeleteSearchedRows(pSpatFilt_ICPRSeedPoint)
            Catch ex As Exception

            End Try

            Dim pFtr_ICPRSeedPoint As IFeature
            pFtr_ICPRSeedPoint = pFeatCls_ICPRSeedPoint.CreateFeature()
            pFtr_ICPRSeedPoint.Shape = m_point
            pFtr_ICPRSeedPoint.Value(ICPRSeedPointFldHydroID.index) = varUIDs(0)
            ' NAME is the prefix followed by the HydroID; with prefix "S" and HydroID 123 it
            ' becomes "S123".
            pFtr_ICPRSeedPoint.Value(ICPRSeedPointFldName.index) = unexistType & varUIDs(0)
            pFtr_ICPRSeedPoint.Value(ICPRSeedPointFldType.index) = seedPointType
            pFtr_ICPRSeedPoint.Store()

            ' The success path passes False and the error path passes True when closing the edit
            ' session.
            pGPUtilities.CleanupEditSession(False)
            editSessionOpen = False

        Catch ex As Exception
            ' The full exception text goes back through msgReturn, and the caller shows it because
            ' the returned value is not empty.
            msgReturn = ex.ToString
            If editSessionOpen Then
                pGPUtilities.CleanupEditSession(True)
            End If
            ' The integer converts to the string "20003", which the caller treats as a non-empty
            ' result.
            Return 20003  ' err 20003 = operation cancelled
        Finally
            ' The view is refreshed after both success and rejection so that deleted or added seed
            ' points show at once.
            m_activeview.Refresh()
            ' Releases every COM object this method obtained, whichever path it left by.
            If Not pTopoOp Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTopoOp)
                pTopoOp = Nothing
            End If
            If Not pFtrCursor_hydroJunction Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFtrCursor_hydroJunction)
                pFtrCursor_hydroJunction = Nothing
            End If
            If Not pFtrCursor_hydroEdge Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFtrCursor_hydroEdge)
                pFtrCursor_hydroEdge = Nothing
            End If
            If Not pFeatCls_hydrojct Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCls_hydrojct)
                pFeatCls_hydrojct = Nothing
            End If
            If Not pFeatCls_hydroedge Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCls_hydroedge)
                pFeatCls_hydroedge = Nothing
            End If
            If Not pFeatCls_ICPRSeedPoint Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCls_ICPRSeedPoint)
                pFeatCls_ICPRSeedPoint = Nothing
            End If
            If Not pTable_ICPRSeedPoint Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTable_ICPRSeedPoint)
                pTable_ICPRSeedPoint = Nothing
            End If
        End Try
    End Function
End Class
