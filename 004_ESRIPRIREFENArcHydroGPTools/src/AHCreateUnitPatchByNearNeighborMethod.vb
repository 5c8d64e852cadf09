' Provides an ArcGIS geoprocessing tool that builds a unit patch polygon feature class. Its inputs
' are multi-record functional patch polygons, functional patch polygons, patch connection points,
' a suitability raster and a positive minimum patch volume. ParameterInfo defines six parameters
' from layer definitions, taken from the XML configuration or else built in code, and stores each
' layer's parameter position in its Index. Validate builds those parameters when needed, lets
' UpdateParameters fill empty values from defaults, then runs the standard internal validation.
' Execute reads the threshold and three tuning values, matches each parameter value to its layer
' through Index, resolves data locations, hands the work to
' ApConfigGPSS.CreateUnitPatchByNNMethodR and returns the UnitPatch path as output. The shared
' cApLayers collection is filled by ParameterInfo and replaced by Execute, so ParameterInfo must
' run before Execute.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.APUtils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports System.Collections
Imports ESRI.ArcGIS.SpatialAnalyst

Public Class AHCreateUnitPatchByNearNeighborMethod
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Starts nonzero so that the first UpdateParameters call seeds default values, after which it
    ''' is set to 0; it is also passed to the threshold parameter builder.
    ''' </summary>
    Dim m_iInitTool As Integer = -9999
    Dim m_metaDataFile As String = "AHCreateUnitPatchByNearNeighborMethod.xml"
    Dim m_helpContextID As Long = 60050010
    Dim m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the default parameter array from ParameterInfo until UpdateParameters replaces it with
    ''' the live parameter values; Validate passes it to InternalValidate.
    ''' </summary>
    Dim m_parameters As IArray
    Dim m_apProgMgr As ApProgworkMgr
    Dim m_ahdName As String
    Dim m_ahProjName As String
    Dim m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Empty until the configuration is loaded in ParameterInfo; Execute treats an empty value as a
    ''' sign that the configuration still has to be initialised.
    ''' </summary>
    Dim m_configNodeName As String
    ''' <summary>
    ''' Set to 4 by ParameterInfo; Execute and UpdateParameters read the threshold value at this
    ''' position.
    ''' </summary>
    Dim m_thresholdIndex As Integer ' must be private to each class.

    ''' <summary>
    ''' Layer definitions keyed by TagName; each entry's Index gives its position in the parameter
    ''' array.
    ''' </summary>
    Private cApLayers As ApLayers
    ''' <summary>
    ''' Loop counter used by UpdateParameters.
    ''' </summary>
    Dim i%

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "CreateUnitPatchByNearNeighborMethod"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Create Unit Patch By Near Neighbor Method"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Any failure while resolving the function name is swallowed, and FullName then
            ' returns Nothing.
            Try
                Dim pfunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
                FullName = pfunctionFactory.GetFunctionName(Name)
                ' Let the object get released on the next garbage collection.
                pfunctionFactory = Nothing
            Catch
            End Try
        End Get

    End Property

    Public Function GetRenderer(ByVal gpParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' A new array is built on every call; if anything throws, Nothing is returned in its
            ' place.
            Dim pParameters As IArray = New ArrayClass
            Try
                ' check first in case of GP call into function to see whether the static variables have been assigned their values ?????
                ' ApConfig.initConfig() is not called unless in ArcMap session.
                ' setup GPUtilities object to access member functions in unpacking value or setting up parameters.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                Dim projName As String
                Dim pGPParameterEdit3 As IGPParameterEdit3
                Dim pAplayer As ApLayer
                Dim pXmlNode As XmlNode
                Dim pApLayers As ApLayers, pApLayerItem As ApLayer
                Dim pApFields As ApFields, pApField As ApField
                Dim pMxDoc As IMxDocument
                ' If a map session supplies a program manager, that manager is used and the
                ' project name is taken from the active map; otherwise the configuration file is
                ' loaded from the application path, and the node name it returns is kept for later
                ' calls.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    pMxDoc = m_apProgMgr.pMxDoc
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' Getting default layers used as function's input:
                pXmlNode = m_apProgMgr.GetFunctionParamNode(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "CreateUnitPatchByNearNeighborMethod", _
                    "ApLayers[@TagName='DATALAYERS']", "", "")

                ' The DATALAYERS node lists layer tags; each tag is resolved against the project,
                ' and tags that resolve to Nothing are left out. cApLayers is replaced only when
                ' the node exists, so otherwise the collection from an earlier call is kept.
                If Not pXmlNode Is Nothing Then
                    pApLayers = m_apProgMgr.GetApLayers(pXmlNode, "TagName")

                    cApLayers = New ApLayers
                    If Not pApLayers Is Nothing Then
                        For Each pApLayerItem In pApLayers.Values
                            pAplayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayerItem.TagName, projName, True)
                            If Not pAplayer Is Nothing Then
                                cApLayers.Add(pAplayer, pAplayer.TagName)
                            End If
                        Next
                    End If
                End If

                ' GetOutputFCfromGDB()? because these layers are not mandatory and cannot be assigned properties in ArcHydro layers "DefaultLayers" node.
                ' Doesn't want to create the configNode in Workspace because sometimes these fcs are also used for input. This way may mess up things.
                '############## ############## ############## ############## ############## ##############
                pApFields = New ApFields
                ' Field templates shared by the layer definitions below; each layer receives only
                ' the fields it needs, looked up by tag.
                pApField = New ApField
                pApField.Name = "ZoneID" : pApField.FieldType = esriFieldType.esriFieldTypeInteger
                pApFields.Add(pApField, pApField.TagName)
                pApField = New ApField
                pApField.Name = "FEATUREID" : pApField.FieldType = esriFieldType.esriFieldTypeInteger
                pApFields.Add(pApField, pApField.TagName)
                pApField = New ApField
                pApField.Name = "ValueSum" : pApField.FieldType = esriFieldType.esriFieldTypeDouble
                pApFields.Add(pApField, pApField.TagName)
                pApField = New ApField
                pApField.Name = "IsValid" : pApField.FieldType = esriFieldType.esriFieldTypeInteger
                pApFields.Add(pApField, pApField.TagName)
                '############## ############## ############## ############## ############## ##############


                ' Define input raster dataset:
                If cApLayers Is Nothing OrElse cApLayers.Count = 0 Then
                    cApLayers = New ApLayers

                    pApLayerItem = New ApLayer
                    With pApLayerItem
                        .TagName = "FunctionalPatchMultipleRecs" : .LayerType = ApLayer.ApLayerType.ApFeatureLayer
                        .ShapeType = esriGeometryType.esriGeometryPolygon : .Name = .TagName
                        .Desc = "Functional Patch Multiple Records:"
                        pAplayer = pApLayerItem
                    End With
                    pAplayer.Fields.Add(pApFields.GetApFieldByTagName("ZoneID"), "ZoneID") : pAplayer.Fields.Add(pApFields.GetApFieldByTagName("ValueSum"), "ValueSum") : pAplayer.Fields.Add(pApFields.GetApFieldByTagName("IsValid"), "IsValid")
                    cApLayers.Add(pAplayer, pAplayer.TagName)

                    pApLayerItem = New ApLayer
                    With pApLayerItem
                        .TagName = "FunctionalPatch" : .LayerType = ApLayer.ApLayerType.ApFeatureLayer
                        .ShapeType = esriGeometryType.esriGeometryPolygon : .Name = .TagName
                        .Desc = "Functional Patch:"
                        pAplayer = pApLayerItem
                    End With
                    pAplayer.Fields.Add(pApFields.GetApFieldByTagName("ZoneID"), "ZoneID") ' field names and types shall be same through GP functions.
                    cApLayers.Add(pAplayer, pAplayer.TagName)
                    pApLayerItem = New ApLayer
                    With pApLayerItem
                        .TagName = "ConnectionPointPatch" : .LayerType = ApLayer.ApLayerType.ApFeatureLayer
                        .ShapeType = esriGeometryType.esriGeometryPoint : .Name = .TagName
                        .Desc = "Patch Connection Point:"
                        pAplayer = pApLayerItem
                    End With
                    cApLayers.Add(pAplayer, pAplayer.TagName)
                    pApLayerItem = New ApLayer
                    pApLayerItem.TagName = "FITGRID" : pApLayerItem.LayerType = ApLayer.ApLayerType.APRasterLayer
                    pApLayerItem.Desc = "Suitability Raster:"
                    cApLayers.Add(pApLayerItem, pApLayerItem.TagName)

                    pApLayerItem = New ApLayer
                    With pApLayerItem
                        .TagName = "UnitPatch" : .LayerType = ApLayer.ApLayerType.ApFeatureLayer
                        .ShapeType = esriGeometryType.esriGeometryPolygon : .Name = .TagName
                        .Desc = "Unit Patch:"
                        pAplayer = pApLayerItem
                    End With
                    pAplayer.Fields.Add(pApFields.GetApFieldByTagName("ZoneID"), "ZoneID") : pAplayer.Fields.Add(pApFields.GetApFieldByTagName("FEATUREID"), "FEATUREID")
                    pAplayer.Fields.Add(pApFields.GetApFieldByTagName("ValueSum"), "ValueSum") : pAplayer.Fields.Add(pApFields.GetApFieldByTagName("IsValid"), "IsValid")
                    cApLayers.Add(pAplayer, pAplayer.TagName)
                End If
                ' Each of the four inputs is looked up by tag and created if missing, so a partial
                ' configuration still yields every parameter. The order of pParameters.Add calls
                ' fixes each parameter's position, and that position must match the Index assigned
                ' just after.
                pAplayer = cApLayers.GetApLayerByTagName("FunctionalPatchMultipleRecs")
                If pAplayer Is Nothing Then
                    pApLayerItem = New ApLayer
                    With pApLayerItem
                        .TagName = "FunctionalPatchMultipleRecs" : .LayerType = ApLayer.ApLayerType.ApFeatureLayer
                        .ShapeType = esriGeometryType.esriGeometryPolygon : .Name = .TagName
                        .Desc = "Functional Patch Multiple Records:"
                        pAplayer = pApLayerItem
                    End With
                    pAplayer.Fields.Add(pApFields.GetApFieldByTagName("ZoneID"), "ZoneID") : pAplayer.Fields.Add(pApFields.GetApFieldByTagName("ValueSum"), "ValueSum") : pAplayer.Fields.Add(pApFields.GetApFieldByTagName("IsValid"), "IsValid")
                    cApLayers.Add(pAplayer, pAplayer.TagName)
                End If
                pAplayer.ForInput = True
                pGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", pAplayer, pAplayer.TagName, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pGPParameterEdit3)
                ' Execute uses Index to pick this layer's value from paramvalues, so it must equal
                ' the position just added.
                pAplayer.Index = 0


                pAplayer = cApLayers.GetApLayerByTagName("FunctionalPatch")
                If pAplayer Is Nothing Then
                    pApLayerItem = New ApLayer
                    With pApLayerItem
                        .TagName = "FunctionalPatch" : .LayerType = ApLayer.ApLayerType.ApFeatureLayer
                        .ShapeType = esriGeometryType.esriGeometryPolygon : .Name = .TagName
                        .Desc = "Functional Patch:"
                        pAplayer = pApLayerItem
                    End With
                    pAplayer.Fields.Add(pApFields.GetApFieldByTagName("ZoneID"), "ZoneID") ' field names and types shall be same through GP functions.
                    cApLayers.Add(pAplayer, pAplayer.TagName)
                End If
                pAplayer.ForInput = True
                pGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", pAplayer, pAplayer.TagName, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pGPParameterEdit3)
                pAplayer.Index = 1

                pAplayer = cApLayers.GetApLayerByTagName("ConnectionPointPatch")
                If pAplayer Is Nothing Then
                    pApLayerItem = New ApLayer
                    With pApLayerItem
                        .TagName = "ConnectionPointPatch" : .LayerType = ApLayer.ApLayerType.ApFeatureLayer
                        .ShapeType = esriGeometryType.esriGeometryPoint : .Name = .TagName
                        .Desc = "Patch Connection Point:"
                        pAplayer = pApLayerItem
                    End With
                    cApLayers.Add(pAplayer, pAplayer.TagName)
                End If
                pAplayer.ForInput = True
                pGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", pAplayer, pAplayer.TagName, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pGPParameterEdit3)
                pAplayer.Index = 2

                pAplayer = cApLayers.GetApLayerByTagName("FITGRID")
                If pAplayer Is Nothing Then
                    pAplayer = New ApLayer
                    pAplayer.TagName = "FITGRID" : pAplayer.LayerType = ApLayer.ApLayerType.APRasterLayer
                    pAplayer.Desc = "Suitability Raster:"
                    cApLayers.Add(pAplayer, pAplayer.TagName)
                End If
                pAplayer.ForInput = True
                pGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", pAplayer, pAplayer.TagName, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pGPParameterEdit3)
                pAplayer.Index = 3

                ' The threshold is a required double with a default of 0. Execute rejects values
                ' of 0 or less, so the user must enter a positive number.
                pGPParameterEdit3 = ApConfigGP.GetGPParameterDouble(0, 0, "minimumPatchVolume", "Minimum patch index volume", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, -999, True, m_iInitTool)
                pParameters.Add(pGPParameterEdit3)
                m_thresholdIndex = 4


                ' Define output features classes produced : 
                ' may need to be output as "DEFAULT", so the combo box with the ORIGINAL workspace of the operational fcs set in ArcHydro4.xml is shown.
                projName = m_apProgMgr.GetVectorLocation(m_configNodeName, "")
                pAplayer = cApLayers.GetApLayerByTagName("UnitPatch")
                If pAplayer Is Nothing Then
                    pApLayerItem = New ApLayer
                    With pApLayerItem
                        .TagName = "UnitPatch" : .LayerType = ApLayer.ApLayerType.ApFeatureLayer
                        .ShapeType = esriGeometryType.esriGeometryPolygon : .Name = .TagName
                        .Desc = "Unit Patch:"
                        pAplayer = pApLayerItem
                    End With
                    pAplayer.Fields.Add(pApFields.GetApFieldByTagName("ZoneID"), "ZoneID") : pAplayer.Fields.Add(pApFields.GetApFieldByTagName("FEATUREID"), "FEATUREID")
                    pAplayer.Fields.Add(pApFields.GetApFieldByTagName("ValueSum"), "ValueSum") : pAplayer.Fields.Add(pApFields.GetApFieldByTagName("IsValid"), "IsValid")
                    cApLayers.Add(pAplayer, pAplayer.TagName)
                End If
                ' Marks the layer as output, with its data created later by the location resolver
                ' in Execute.
                pAplayer.ForInput = False : pAplayer.CanCreate = ApLayer.ApLayerCreation.ApCreateQueryLater
                pGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer(projName, pAplayer, pAplayer.TagName, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pGPParameterEdit3)
                ' Index 5, because position 4 holds the threshold, which has no layer.
                pAplayer.Index = 5
                ' ############## ############## ############## ############## ############## ##############

            Catch ex As Exception
                ' Validate then keeps Nothing as m_parameters, and a later call rebuilds the
                ' array.
                pParameters = Nothing
            Finally
                ' Forcing collection and finalisation releases the COM objects created while
                ' building the parameters.
                System.GC.Collect() : System.GC.WaitForPendingFinalizers() ' this will ensure most Com reference be counted down.
            End Try
            Return pParameters
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
        ByVal updateValues As Boolean, _
        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' The default parameters are built once and reused across validations until
            ' UpdateParameters replaces them.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            'first call updateParameters, then call internalValidate
            If updateValues Then
                ' UpdateParameters runs first so that values seeded from defaults are included in
                ' the internal validation below; it also replaces m_parameters with the live
                ' values.
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim gpMessages As IGPMessages
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, gpMessages)
            Return gpMessages
        Catch ex As Exception
            ' After logging, the error is returned to the host as a message.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Failures are written to the log and returned as an error message with code -422
            ' rather than thrown to the host.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(-422, "AHCreateUnitPatchByNearNeighborMethod: " & ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
        ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        ' Declared outside the Try so that the Finally block can release it on every path.
        Dim pSpatialRef As ISpatialReference = Nothing

        Try
            Dim pGPparam As IGPParameter, pGPvalue As IGPValue
            Dim pAplayer As ApLayer
            Dim sRet As String
            Dim htInputFCs As New System.Collections.Hashtable
            Dim newApLayers As ApLayers

            '##################################################################
            Dim fdrA As Integer = 50
            Dim idefaultRadius As Integer = 1
            Dim iMaxLoops As Integer = 300
            Dim threshold As IGPParameter
            Dim thresholdvalue As Double
            '##################################################################

            Dim lDebug As Integer

            ' get input from GUI:
            '##################################################################
            If m_configNodeName = "" Then
                ' If ParameterInfo never loaded the configuration in this instance, it is
                ' initialised here before any configuration value is read.
                ApConfig.initConfig("ArcHydroTools.xml", True, "AP", 7, "")
                ApConfig.Write2Log("ArcHydroTools.xml is loaded by GP.ParameterInfo()", False, -1, True, "", Nothing)
            End If

            '##################################################################
            threshold = paramvalues.Element(m_thresholdIndex)
            ' If parsing fails, thresholdvalue stays 0 and is rejected by the next check; for
            ' example, text "abc" gives 0 and error -256, while "2.5" passes.
            Double.TryParse(m_gpUtilities.UnpackGPValue(threshold).GetAsText(), thresholdvalue)
            If thresholdvalue <= 0 Then
                message.AddError(-256, "Invalid Threshold value " & thresholdvalue & ". Threshold > 0")
                Return
            End If

            ' NumberOfRings comes from the configuration; missing, unparsable or negative values
            ' become 50, while 0 is kept.
            If Not Integer.TryParse(ApConfigWork.pApProgMgr.GetFunctionParam(m_configNodeName, _
                "CreateUnitPatchByNearNeighborMethod", "NumberOfRings", "", ""), fdrA) Then
                fdrA = 50 ' no enough info to decide distance to consider conservatively.
            End If
            If fdrA < 0 Then
                fdrA = 50
            End If

            ' DefaultRadius falls back to 1 when missing, unparsable or negative; 0 is kept.
            If Not Integer.TryParse(ApConfigWork.pApProgMgr.GetFunctionParam(m_configNodeName, _
                "CreateUnitPatchByNearNeighborMethod", "DefaultRadius", "", ""), idefaultRadius) Then
                idefaultRadius = 1 ' no enough info to decide distance to consider conservatively.
            End If
            If idefaultRadius < 0 Then
                idefaultRadius = 1
            End If


            ' MaxLoops becomes 501 when missing or unparsable, and any parsed value below 10
            ' becomes 300; for example, "5" gives 300 and "" gives 501.
            If Not Integer.TryParse(ApConfigWork.pApProgMgr.GetFunctionParam(m_configNodeName, _
                "CreateUnitPatchByNearNeighborMethod", "MaxLoops", "", ""), iMaxLoops) Then
                iMaxLoops = 501 ' no enough info to decide distance to consider conservatively.
            End If
            If iMaxLoops < 10 Then
                iMaxLoops = 300
            End If
            '##################################################################


            pAplayer = cApLayers.GetApLayerByTagName("FITGRID")
            ' The suitability raster's spatial reference is passed to the location resolver below,
            ' which uses it for outputs it has to create.
            pGPparam = paramvalues.Element(pAplayer.Index)
            pGPvalue = m_gpUtilities.UnpackGPValue(pGPparam)
            pSpatialRef = CType(pGPvalue, IDEGeoDataset).SpatialReference

            htInputFCs = New Hashtable
            ' Makes ValueSum and IsValid required fields on the multi-record input, adding either
            ' definition if the layer lacks it.
            pAplayer = cApLayers.GetApLayerByTagName("FunctionalPatchMultipleRecs")
            If Not pAplayer Is Nothing Then
                Dim pApFields As ApFields, pApField As ApField
                pApFields = pAplayer.Fields
                pApField = pApFields.GetApFieldByTagName("ValueSum")
                If pApField Is Nothing Then
                    pApField = pApFields.Create("ValueSum", ApField.ApFieldMustExist.ApValueRequired, esriFieldType.esriFieldTypeDouble)
                    pApFields.Add(pApField, pApField.TagName)
                End If
                pApField.MustExist = ApField.ApFieldMustExist.ApValueRequired
                pApField = pApFields.GetApFieldByTagName("IsValid")
                If pApField Is Nothing Then
                    pApField = pApFields.Create("IsValid", ApField.ApFieldMustExist.ApValueRequired, esriFieldType.esriFieldTypeInteger)
                    pApFields.Add(pApField, pApField.TagName)
                End If
                pApField.MustExist = ApField.ApFieldMustExist.ApValueRequired
            End If

            ' Every layer in cApLayers must carry a valid Index into paramvalues. Values are
            ' collected by tag, output layers are set to create later, and bit 2 of the debug
            ' level echoes each value as a message.
            For Each pAplayer In cApLayers.Values
                pGPparam = paramvalues.Element(pAplayer.Index)
                pGPvalue = m_gpUtilities.UnpackGPValue(pGPparam)
                If pAplayer.ForInput = False Then
                    pAplayer.CanCreate = ApLayer.ApLayerCreation.ApCreateQueryLater
                End If
                htInputFCs.Add(pAplayer.TagName, pGPvalue)
                If (ApConfig.AppDebugLevel And 2) = 2 Then
                    message.AddMessage(pAplayer.Index & ". " & pAplayer.Name & ", " & pGPvalue.GetAsText())
                End If
            Next

            ' The way the code is implemented is that it will return exisitng data when the layer exist. Otherwise, it will create a output location and return an empty ppapLayer object.
            newApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, cApLayers, htInputFCs, sRet, pSpatialRef, "", False)
            cApLayers = newApLayers


            ' A ProgDebug value in the configuration overrides the global debug level; otherwise
            ' the current global level is used.
            If Not Integer.TryParse(ApConfigWork.pApProgMgr.GetProgramParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "ProgDebug", ""), lDebug) Then
                lDebug = ApConfig.AppDebugLevel
            Else
                ApConfig.AppDebugLevel = lDebug
            End If

            ' A resolution failure ends the tool with error code 2 before any computation.
            If sRet <> "" Then
                message.AddError(2, sRet)
                Return
            End If

            ' ############################################################
            ApConfigGPSS.CreateUnitPatchByNNMethodR(cApLayers, thresholdvalue, fdrA, idefaultRadius, iMaxLoops, TrackCancel, message, lDebug)

            ' which layer to be output to map is not configurable here because couldn't find a way to assign one to the pApLayer XmlNode.
            pAplayer = newApLayers.GetApLayerByTagName("UnitPatch")
            pGPparam = paramvalues.Element(pAplayer.Index)
            Dim pOutGPValue As IGPValue
            ' May need to make a copy (produce a new shapfile for tasks, then copy and enrich the original version in GDB.
            pOutGPValue = m_gpUtilities.CreateParameterValue(pAplayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
            m_gpUtilities.PackGPValue(pOutGPValue, pGPparam)

            ' The output is added to the map only when the host allows it and the geoprocessor's
            ' AddOutputsToMap setting is on.
            If m_gpUtilities.CanAddToMap() AndAlso m_geoProcessor.AddOutputsToMap Then
                m_gpUtilities.AddToMap(pOutGPValue, pAplayer.Name, False, Nothing)
            End If
            pGPparam.Value.SetAsText(pAplayer.FullDataPathFC)
            Return
        Catch ex As Exception
            ' Unlike Validate, the message here carries the full exception text, including the
            ' stack.
            message.AddError(-422, "AHCreateUnitPatchByNearNeighborMethod: " & ex.ToString)
            Return
        Finally
            ' The spatial reference taken from the raster is released on success, on early return
            ' and after an error.
            If Not pSpatialRef Is Nothing Then
                Marshal.ReleaseComObject(pSpatialRef)
                pSpatialRef = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when messages is Nothing. Because debugLevel And -1 equals debugLevel, any
    ''' nonzero level adds the message; for example, 0 adds nothing and 2 adds it.
    ''' </summary>
    Overloads Shared Sub ShowMsgGP(ByVal messages As IGPMessages, ByVal sMsg As String, ByVal debugLevel As Integer)
        If Not messages Is Nothing Then
            If (debugLevel And -1) Then messages.AddMessage(sMsg)
        End If
    End Sub

    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
        ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
        ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        ' Any exception raised here is written to the log and swallowed, so Validate still returns
        ' its messages.
        Try
            CType(Messages, IGPMessage).IsError()
            'Wrong for get tool error right here right now
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
        ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try
            Dim pGPParam As IGPParameter
            Dim pGPValue As IGPValue

            'If not initialized yet, set variables to the initialization values and get initial GP values for parameters.
            If Me.m_iInitTool <> 0 Then
                Me.m_iInitTool = 0
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then
                    For i = 0 To m_parameters.Count - 1
                        Dim pPrjGPParam As IGPParameter3 = paramvalues.Element(i)
                        Dim pPrjGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPrjGPParam)
                        If pPrjGPValue.GetAsText <> "" Then Exit For
                        pGPParam = m_parameters.Element(i)
                        pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                        pPrjGPValue.SetAsText(pGPValue.GetAsText)
                        m_gpUtilities.PackGPValue(pPrjGPValue, pPrjGPParam)
                    Next
                End If
            End If
            ' From here on, Validate's InternalValidate works against the live values instead of
            ' the defaults.
            m_parameters = paramvalues

            pGPParam = paramvalues.Element(m_thresholdIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            pGPValue.IsEmpty()

        Catch ex As Exception
            ' Errors are logged only, so validation continues with whatever values were set.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Overloads Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
        ByVal updateValues As Boolean, _
        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

        ' Delegates to Validate with the same arguments.
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
    End Sub
    Function GetRenderer1(ByVal pParam As IGPParameter) As Object
    End Function
    Function IsLicensed1() As Boolean
    End Function

    Private ReadOnly Property IGPFunction2_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_MetadataFile() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_Name() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            ' Builds a new parameter array on each call through the public ParameterInfo.
            Return ParameterInfo
        End Get
    End Property
End Class
