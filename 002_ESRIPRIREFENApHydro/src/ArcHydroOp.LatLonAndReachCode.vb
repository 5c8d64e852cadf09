' These methods share one parameter Hashtable: each reads its inputs from that table, does map or
' XML configuration lookups, writes its results back into it and returns it. getParamFields turns
' configured field definitions into a field-to-header map and a set of non-global fields.
' ComputeLatLon finds the watershed point feature by object ID and passes its shape to
' ComputeLatLonFromPoint, which projects it into one or more geographic datums. ProjectFromLatLon
' builds a point from zoom coordinates and projects it. GetDrainID reads HYDROID from a watershed
' feature, and GetReachCodeandMeasure copies reach code and measure attributes from the watershed
' point. Most failures are written to RETURNCODE/RETURNMSG keys or the log instead of being
' thrown.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Partial Public Class ArcHydroOp
#Region "Class Constants"
#End Region
#Region "Public Methods"

    ''' <summary>
    ''' Key2ParamFields is set to "ParamFields" so the caller learns which key holds the field map.
    ''' The returned table is the htParams passed in, with ParamFields, LOCALPARAMS and possibly
    ''' ParamsDisplayOrder added.
    ''' </summary>
    Public Function getParamFields(ByVal htParams As Hashtable, ByRef Key2ParamFields As String) As Hashtable
        Dim startTick As Long

        startTick = Date.Now.Ticks
        Try
            Dim pApFlds As ApFields
            Dim sXMLConfig As String
            Dim sNodeName As String
            Dim xFunctionNode As Xml.XmlNode
            Dim htParamFields As New Hashtable
            Dim useDesc As Int32 = 0
            Dim pCol As dCollection
            Dim apFldsGlobal As New Hashtable
            Dim sParamDispOrder As String
            Dim arrParamDispOrder() As String = Nothing

            ' XMLCONFIG must hold a numeric string, because CInt turns it into the index of the
            ' config node. A value such as "abc" throws, and the outer Catch then records the
            ' error under _ClassName.
            sXMLConfig = ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG")
            sNodeName = ApConfigWork.pApProgMgr.ConfigNodeName(CInt(sXMLConfig))
            xFunctionNode = ApConfigWork.apProgMgr.GetFunctionParamNode(sNodeName, "WshParams", ApConfigWork.K_Fields + "[@TagName='ApFields']")

            ' If the USEDESC lookup fails, useDesc becomes 1, which selects Desc as the column
            ' header. Only a successfully read value other than 1 selects AliasName.
            Try
                useDesc = ApConfigWork.apProgMgr.GetFunctionParam(sNodeName, "WshParams", "USEDESC")
            Catch ex As Exception
                useDesc = 1
            End Try

            Try
                sParamDispOrder = ApConfigWork.apProgMgr.GetFunctionParam(sNodeName, "WshParams", "ParamsDisplayOrder")
            Catch ex0 As Exception
                sParamDispOrder = ""
            End Try

            ' Only a non-empty order string is copied into htParams, and it is stored as the raw
            ' comma-separated text. Split returns at least one element for any non-empty string,
            ' so the inner checks pass whenever this one does.
            If Not sParamDispOrder = "" Then
                arrParamDispOrder = sParamDispOrder.Split(",")
                If Not arrParamDispOrder Is Nothing Then
                    If arrParamDispOrder.Length > 0 Then
                        ApConfigBasic.HashtableAddValue(htParams, "ParamsDisplayOrder", sParamDispOrder, True)
                    End If
                End If
            End If

            ' Without a function node, both tables stay empty but are still stored under their
            ' keys below, so callers always find ParamFields and LOCALPARAMS after a normal run.
            If Not xFunctionNode Is Nothing Then
                pApFlds = ApConfigWork.apProgMgr.GetApFields(xFunctionNode)

                'the key is the fieldname; Value the Column Header for that field in the table
                Dim pApFld As ApField
                For Each pApFld In pApFlds.Values
                    ' Entries are keyed by TagName. The header is chosen per field by useDesc, as
                    ' set above.
                    ApConfigBasic.HashtableAddValue(htParamFields, pApFld.TagName, IIf(useDesc = 1, pApFld.Desc, pApFld.AliasName), True)
                    pCol = pApFld.getAdditionalParams
                    If Not pCol Is Nothing Then
                        s = pCol.GetValueString("GLOBAL", "")
                        ' GLOBAL is trimmed and compared case-insensitively. For example, " False
                        ' " becomes "FALSE" and marks the field as local. A missing GLOBAL value
                        ' ("") or any other value leaves the field out of LOCALPARAMS.
                        If Trim(s) = "0" Or Trim(UCase(s)) = "FALSE" Then
                            ApConfigBasic.HashtableAddValue(apFldsGlobal, pApFld.TagName, pApFld.TagName, True)
                        End If
                    End If
                Next
            End If
            Key2ParamFields = "ParamFields"
            ApConfigBasic.HashtableAddValue(htParams, Key2ParamFields, htParamFields, True)
            ApConfigBasic.HashtableAddValue(htParams, "LOCALPARAMS", apFldsGlobal, True)
        Catch ex As Exception
            ' A failure before the stores above leaves ParamFields and LOCALPARAMS unset. In that
            ' case only the message and stack trace are recorded, under the class-name key.
            ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message + ", " + ex.StackTrace, False)
        End Try
        Return htParams
    End Function

    ''' <summary>
    ''' Resolves the watershed point layer in three steps: first by layer name in the map, then by
    ''' dataset name, then from the TARGETLAYERS ApLayer tagged GlobalWatershedPoint. It then reads
    ''' the PNTOID feature, returns its HUCID through sHucIndex and delegates the coordinate work to
    ''' ComputeLatLonFromPoint.
    ''' </summary>
    Public Shared Function ComputeLatLon(ByVal pMap As IMap, ByRef htparams As Hashtable, ByRef sHucIndex As String) As Hashtable
        Dim pPrjfeatclass As IFeatureClass
        Dim pFeature As IFeature
        Dim pPrjfeatLyr As IFeatureLayer = Nothing
        Dim blnwspLayerExist As Boolean
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer
        Dim lwsPOID As Integer
        Dim strWshdPnt As String
        Dim pPoint As IPoint
        Dim pApProgMgr As ApProgworkMgr

        Try
            Try
                ' PNTOID is converted implicitly to Integer. An empty or non-numeric value makes
                ' the method return at once with only RETURNMSG set and no RETURNCODE.
                lwsPOID = ApConfigBasic.HashtableGetString(htparams, "PNTOID")

            Catch ex As Exception
                ApConfigBasic.HashtableAddValue(htparams, "RETURNMSG", "ComputeLatLon: Error retrieved POID. " + ex.Message + ".")
                Return htparams
            End Try

            ' The GlobalWatershedPoint entry can override the layer name to search for. An empty
            ' entry falls back to the literal name.
            strWshdPnt = ApConfigBasic.HashtableGetString(htparams, "GlobalWatershedPoint")


            If strWshdPnt = "" Then
                strWshdPnt = "GlobalWatershedPoint"
            End If

            pApProgMgr = ApConfigWork.apProgMgr


            ' With no map, pPrjfeatLyr stays Nothing, so control goes straight to the TARGETLAYERS
            ' fallback below.
            If Not pMap Is Nothing Then
                pPrjfeatLyr = pApProgMgr.pUtils.GetpLayerByName(pMap, strWshdPnt)
                If pPrjfeatLyr Is Nothing Then
                    pPrjfeatLyr = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, strWshdPnt)
                End If
            End If
            blnwspLayerExist = True
            ' A layer that is found but not Valid counts as missing, so the fallback is still
            ' tried.
            If pPrjfeatLyr Is Nothing Then
                blnwspLayerExist = False
            ElseIf Not pPrjfeatLyr.Valid Then
                blnwspLayerExist = False
            End If
            If Not blnwspLayerExist Then
                blnwspLayerExist = True
                pApLayers = ApConfigBasic.HashtableGetValue(htparams, "TARGETLAYERS")
                If Not pApLayers Is Nothing Then
                    ' The fallback always uses the fixed tag, even when the name was overridden
                    ' above.
                    pApLayer = pApLayers.GetApLayerByTagName("GlobalWatershedPoint")
                    If Not pApLayer Is Nothing Then
                        pPrjfeatLyr = pApLayer.pLayer
                    End If
                    If pPrjfeatLyr Is Nothing Then
                        blnwspLayerExist = False
                    ElseIf Not pPrjfeatLyr.Valid Then
                        blnwspLayerExist = False
                    End If
                Else
                    blnwspLayerExist = False
                End If
            End If

            If Not blnwspLayerExist Then
                ApConfigBasic.HashtableAddValue(htparams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound, False)
                ApConfigBasic.HashtableAddValue(htparams, "RETURNMSG", "WatershedPoint layer not found.", False)
                ApConfig.Write2Log("ComputeLatLon: Watershed Point layer not found.", False, -1L, True, "", Nothing)
                ' Exit Try skips the feature read. htparams is then returned with LayerNotFound as
                ' its return code.
                Exit Try
            End If


            pPrjfeatclass = pPrjfeatLyr.FeatureClass
            pFeature = pPrjfeatclass.GetFeature(lwsPOID)
            ' ShapeCopy gives an independent geometry, so projecting it later does not change the
            ' feature's stored shape.
            pPoint = pFeature.ShapeCopy
            sHucIndex = pApProgMgr.pUtils.GetValue(pFeature, "HUCID")
            ' ComputeLatLonFromPoint returns the table it was given, so this assignment keeps the
            ' same table object.
            htparams = ComputeLatLonFromPoint(pMap, pPoint, htparams)

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString() + " in ComputeLatLon", False, -1L, True, "", Nothing)
            ApConfigBasic.HashtableAddValue(htparams, "RETURNMSG", ex.ToString() + " in ComputeLatLon", False)
        End Try
        Return htparams
    End Function

    ''' <summary>
    ''' For each datum name listed in LATLONGTYPE, projects pPoint into that datum and stores "Y|X"
    ''' under the name. If the list is missing or empty, NAD27 and NAD83 are used. The NAD83 result
    ''' is also stored as LAT/LON.
    ''' </summary>
    Public Shared Function ComputeLatLonFromPoint(ByVal pMap As IMap, ByVal pPoint As IPoint, ByRef htparams As Hashtable) As Hashtable
        Dim pOutGeographicCoordinateSystem As ISpatialReference2
        Dim sTrans As String
        Dim pDatum As String
        Dim pOutPoint As IPoint
        Dim sKey As String
        Dim hLatLon As Hashtable
        Dim hGeoDatum As Hashtable
        Dim skipSRF As Boolean
        Dim strDatum As String

        Try
            ' strDatum is read from the input point's spatial reference and is not used by the
            ' steps below.
            strDatum = GeometryHelper.getDatum(pPoint.SpatialReference)
            sTrans = ApConfigBasic.HashtableGetValue(htparams, "GeoTransformationArea")

            hLatLon = ApConfigBasic.HashtableGetValue(htparams, "LATLONGTYPE")
            Dim bBlank As Boolean
            bBlank = True
            If Not hLatLon Is Nothing Then
                If hLatLon.Count > 0 Then
                    bBlank = False
                End If
            Else
                hLatLon = New Hashtable
            End If
            If bBlank Then
                ApConfigBasic.HashtableAddValue(hLatLon, "NAD27", "")
                ApConfigBasic.HashtableAddValue(hLatLon, "NAD83", "")
            End If
            ' The keys are copied into hGeoDatum first because the loop writes values back into
            ' hLatLon. Changing a Hashtable while enumerating its Keys would invalidate the
            ' enumerator.
            hGeoDatum = New Hashtable
            For Each sKey In hLatLon.Keys
                ApConfigBasic.HashtableAddValue(hGeoDatum, sKey, sKey)
            Next
            For Each sKey In hGeoDatum.Keys
                pOutPoint = pPoint
                skipSRF = False
                ' Names are trimmed and upper-cased before matching, so "nad83 " selects the NAD83
                ' system. An unknown name is logged and skipped, and its entry keeps whatever
                ' value it had.
                Select Case Trim(UCase(sKey))
                    Case "NAD83"
                        pOutGeographicCoordinateSystem = New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(4269)
                    Case "NAD27"
                        pOutGeographicCoordinateSystem = New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(4267)
                    Case "OLD HAWAIIAN DATUM"
                        pOutGeographicCoordinateSystem = New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(4135)
                    Case Else
                        ApConfig.Write2Log("ComputeLatLonFromPoint: Unknown output geographic datum spatial reference: " & sKey & ".", False, -1L, True, "", Nothing)
                        skipSRF = True
                End Select

                If Not skipSRF Then
                    pOutPoint = GeometryHelper.projectGeo(pPoint, pOutGeographicCoordinateSystem, sTrans, pDatum)
                    ' Latitude comes first. For example, a point at Y 35.1 and X -106.6 is stored
                    ' as "35.1|-106.6".
                    ApConfigBasic.HashtableAddValue(hLatLon, sKey, pOutPoint.Y & "|" & pOutPoint.X, True)
                End If
                ' LAT and LON are written only when NAD83 is in the list. A list holding only
                ' NAD27 leaves them unset.
                If Trim(UCase(sKey)) = "NAD83" Then
                    ApConfigBasic.HashtableAddValue(htparams, "LAT", pOutPoint.Y, True)
                    ApConfigBasic.HashtableAddValue(htparams, "LON", pOutPoint.X, True)
                End If
            Next
            ' Storing the table back makes a table created above, when LATLONGTYPE was missing,
            ' visible to the caller.
            ApConfigBasic.HashtableAddValue(htparams, "LATLONGTYPE", hLatLon, True)

        Catch ex As Exception
            ' Errors are only logged. No return code is set, and any keys written before the
            ' failure remain.
            ApConfig.Write2Log(ex.ToString() + " in ComputeLatLonFromPoint", False, -1L, True, "", Nothing)
        End Try
        Return htparams
    End Function

    ''' <summary>
    ''' Builds a point with X = ZoomLon and Y = ZoomLat, then passes it to doProjection1 together
    ''' with the map's spatial reference and a geographic system chosen by GeoPrjType. The resulting
    ''' X and Y are stored as ZoomX and ZoomY.
    ''' </summary>
    Public Function ProjectFromLatLon(ByVal pMap As IMap, ByRef htparams As Hashtable) As Hashtable
        Dim pOutPoint As IPoint
        Dim pInputGeographicCoordinateSystem, pOUtGeographicCoordinateSystem As ISpatialReference2
        Dim dLat, dLon As Double
        Dim sTypeGeoDatum As String
        Dim lTypeGeoDatum As Integer

        Try
            dLat = ApConfigBasic.HashtableGetDouble(htparams, "ZoomLat")
            dLon = ApConfigBasic.HashtableGetDouble(htparams, "ZoomLon")

            ' GeoPrjType is upper-cased. Only NAD27 selects the NAD27 system; any other value,
            ' including an empty one, uses the NAD83 system.
            sTypeGeoDatum = UCase(ApConfigBasic.HashtableGetString(htparams, "GeoPrjType"))
            Select Case sTypeGeoDatum
                Case "NAD83" : lTypeGeoDatum = 4269
                Case "NAD27" : lTypeGeoDatum = 4267
                Case Else : lTypeGeoDatum = 4269
            End Select

            pOutPoint = New ESRI.ArcGIS.Geometry.Point
            pOutPoint.X = dLon : pOutPoint.Y = dLat

            pInputGeographicCoordinateSystem = pMap.SpatialReference
            pOUtGeographicCoordinateSystem = New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(lTypeGeoDatum)

            ' The last two arguments of doProjection1 are passed as empty strings.
            pOutPoint = doProjection1(pOutPoint, pInputGeographicCoordinateSystem, pOUtGeographicCoordinateSystem, "", "")

            HashtableAddValue(htparams, "ZoomX", pOutPoint.X, False)
            HashtableAddValue(htparams, "ZoomY", pOutPoint.Y, False)

        Catch ex As Exception
            ' If projection fails, ZoomX and ZoomY are not written, and the failure appears only
            ' in the log.
            ApConfig.Write2Log(ex.ToString() + " in ProjectFromLatLon", False, -1L, True, "", Nothing)
        End Try
        Return htparams
    End Function

    ''' <summary>
    ''' Looks up the LayerName layer in the map by name, then by dataset name, then falls back to
    ''' the TARGETLAYERS entry tagged GlobalWatershed. It reads the HYDROID of feature mOID and
    ''' stores it as DRAINID.
    ''' </summary>
    Public Shared Function GetDrainID(ByVal pMap As IMap, ByVal mOID As Long, ByVal LayerName As String, ByVal htParams As Hashtable) As Hashtable
        Dim lDrainID As Long
        Dim pFeature As IFeature = Nothing
        Dim pRFlowlineLayer As IFeatureLayer = Nothing
        Dim blnLayerExist As Boolean
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer = Nothing
        Dim pRFeatureClass As IFeatureClass = Nothing
        Dim iFIndex As Integer

        Try

            blnLayerExist = False
            If Not pMap Is Nothing Then
                pRFlowlineLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByName(pMap, LayerName)
                If pRFlowlineLayer Is Nothing Then
                    pRFlowlineLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByDatasetName(pMap, LayerName)
                End If
                ' blnLayerExist becomes True only inside the map branch, so a Nothing map leads
                ' straight to the TARGETLAYERS fallback.
                blnLayerExist = True
                If pRFlowlineLayer Is Nothing Then
                    blnLayerExist = False
                ElseIf Not pRFlowlineLayer.Valid Then
                    blnLayerExist = False
                End If
            End If
            If Not blnLayerExist Then
                blnLayerExist = True
                pApLayers = ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS")
                If Not pApLayers Is Nothing Then
                    pApLayer = pApLayers.GetApLayerByTagName("GlobalWatershed")
                    If Not pApLayer Is Nothing Then
                        pRFlowlineLayer = pApLayer.pLayer
                    End If
                    If pRFlowlineLayer Is Nothing Then
                        blnLayerExist = False
                    ElseIf Not pRFlowlineLayer.Valid Then
                        blnLayerExist = False
                    End If
                Else
                    blnLayerExist = False
                End If
            End If

            If Not blnLayerExist Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "GetDrainID: Watershed layer not found.")
                ApConfig.Write2Log("GetDrainID: Watershed layer not found.", False, -1L, True, "", Nothing)
                Exit Try
            End If

            pRFeatureClass = pRFlowlineLayer.FeatureClass
            pFeature = pRFeatureClass.GetFeature(mOID)
            iFIndex = pRFeatureClass.FindField("HYDROID")
            ' Without a HYDROID field, lDrainID keeps its default of 0. DRAINID is then stored as
            ' 0.
            If iFIndex > -1 Then
                lDrainID = pFeature.Value(iFIndex)
            End If
            ApConfigBasic.HashtableAddValue(htParams, "DRAINID", lDrainID, True)
        Catch ex As Exception
            ' Every exception caught here is reported with the LayerNotFound code, including
            ' failures after the layer was found, such as the feature read.
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "GetDrainID Error: " & Err.Description)
        Finally
            ' The Finally block releases the feature's COM reference on both the success and the
            ' error path.
            If Not pFeature Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            ' The layer and its feature class are the map's or TARGETLAYERS' own, so they are not
            ' released here.
            pRFeatureClass = Nothing
            pRFlowlineLayer = Nothing
        End Try
        Return htParams
    End Function

    ''' <summary>
    ''' Resolves the watershed point layer in the same order as ComputeLatLon and reads the PNTOID
    ''' feature. It then takes the LinearRefCode and Measure field names from the
    ''' GlobalPointDelineation TargetLayers configuration and stores those attribute values as
    ''' strings in WSHDREACHCODE and WSHDMEASURE.
    ''' </summary>
    Public Shared Function GetReachCodeandMeasure(ByVal pMap As IMap, ByRef htParams As Hashtable) As Hashtable
        Dim pPrjfeatclass As IFeatureClass
        Dim pFeature As IFeature
        Dim pPrjfeatLyr As IFeatureLayer = Nothing
        Dim blnwspLayerExist As Boolean
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer = Nothing
        Dim lwsPOID As Integer
        Dim strWshdPnt As String
        Dim pApProgMgr As ApProgworkMgr
        Dim xFunctionNode As Xml.XmlNode
        Dim pApLayers5 As ApLayers
        Dim startTick As Long

        ' startTick is the start time reported by the timing log in Finally.
        startTick = Date.Now.Ticks
        Try
            lwsPOID = ApConfigBasic.HashtableGetString(htParams, "PNTOID")
            strWshdPnt = ApConfigBasic.HashtableGetString(htParams, "GlobalWatershedPoint")
            If strWshdPnt = "" Then
                strWshdPnt = "GlobalWatershedPoint"
            End If
            pApProgMgr = ApConfigWork.apProgMgr
            If Not pMap Is Nothing Then
                pPrjfeatLyr = pApProgMgr.pUtils.GetpLayerByName(pMap, strWshdPnt)
                If pPrjfeatLyr Is Nothing Then
                    pPrjfeatLyr = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, strWshdPnt)
                End If
            End If
            ' The TARGETLAYERS ApLayer is fetched early because the attribute read below requires
            ' it, even when the map already supplied the layer. Without it, nothing is written and
            ' no error is reported.
            pApLayers = ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS")
            If Not pApLayers Is Nothing Then
                pApLayer = pApLayers.GetApLayerByTagName("GlobalWatershedPoint")
            End If

            blnwspLayerExist = True
            If pPrjfeatLyr Is Nothing Then
                blnwspLayerExist = False
            ElseIf Not pPrjfeatLyr.Valid Then
                blnwspLayerExist = False
            End If
            If Not blnwspLayerExist Then
                blnwspLayerExist = True
                If Not pApLayers Is Nothing Then
                    If Not pApLayer Is Nothing Then
                        pPrjfeatLyr = pApLayer.pLayer
                    End If
                    If pPrjfeatLyr Is Nothing Then
                        blnwspLayerExist = False
                    ElseIf Not pPrjfeatLyr.Valid Then
                        blnwspLayerExist = False
                    End If
                Else
                    blnwspLayerExist = False
                End If
            End If

            If Not blnwspLayerExist Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "WatershedPoint layer not found.", False)
                ApConfig.Write2Log("ComputeLatLon: Watershed Point layer not found.", False, -1L, True, "", Nothing)
                Exit Try
            End If

            pPrjfeatclass = pPrjfeatLyr.FeatureClass
            pFeature = pPrjfeatclass.GetFeature(lwsPOID)
            If Not pFeature Is Nothing AndAlso Not pApLayer Is Nothing Then
                Dim pApFldReachCode As ApField
                Dim pApFldMeasure As ApField

                ' The configuration node name is requested with an empty string. The ApLayer found
                ' here replaces the TARGETLAYERS one, and only its field definitions are used.
                xFunctionNode = pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "GlobalPointDelineation", ApConfigWork.K_LayersNode + "[@TagName='TargetLayers']")
                If Not xFunctionNode Is Nothing Then
                    pApLayers5 = ApConfigWork.apProgMgr.GetApLayers(xFunctionNode, "TagName")
                    If Not pApLayers5 Is Nothing Then
                        pApLayer = pApLayers5.GetApLayerByTagName("GlobalWatershedPoint")
                        If Not pApLayer Is Nothing Then
                            pApFldReachCode = pApLayer.Fields.GetApFieldByTagName("LinearRefCode")
                            pApFldMeasure = pApLayer.Fields.GetApFieldByTagName("Measure")
                            If Not pApFldReachCode Is Nothing Then
                                ' Configured field names are checked against the actual feature
                                ' class. A field that is absent is skipped silently.
                                If pPrjfeatclass.Fields.FindField(pApFldReachCode.Name) > -1 Then
                                    ApConfigBasic.HashtableAddValue(htParams, "WSHDREACHCODE", "" & pFeature.Value(pPrjfeatclass.Fields.FindField(pApFldReachCode.Name)), True)
                                End If
                            End If
                            If Not pApFldMeasure Is Nothing Then
                                If pPrjfeatclass.Fields.FindField(pApFldMeasure.Name) > -1 Then
                                    ApConfigBasic.HashtableAddValue(htParams, "WSHDMEASURE", "" & pFeature.Value(pPrjfeatclass.Fields.FindField(pApFldMeasure.Name)), True)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception sets RETURNCODE to -1 and puts the message, prefixed with the class
            ' name, in RETURNMSG.
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", -1, False)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "ArcHydroOp: " & ex.Message, False)
        Finally
            ' The timing log is written only when bit 1 of WebDebug is set. For example, WebDebug
            ' 3 gives 3 And 1 = 1 and logs, while WebDebug 2 gives 0 and does not.
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApConfig.Write2Log("GetReachCodeandMeasure ", False, startTick, True, "", Nothing)
            End If
        End Try
        Return htParams
    End Function

#End Region

End Class
