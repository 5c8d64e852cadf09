' Builds the preferential node and link feature classes from catchment, sink point, hydro junction
' and hydro edge features plus a terrain raster, as a geoprocessing tool. ParameterInfo defines
' seven parameters in a fixed order and records each position in an index field. UpdateParameters
' and Execute then read paramvalues through those indexes, so the order and the index fields must
' stay in step. ParameterInfo and Execute both get the program manager and config node name either
' from the current map or by loading ArcHydroTools.xml. Execute lists each layer's required
' fields, pairs each layer tag with its GPValue, turns them into prepared layers through
' ApConfigGP, runs ArcHydroOp and can add the two outputs to the map.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The geoprocessing framework drives the tool through IGPFunction2: ParameterInfo first, then
''' Validate (which may call UpdateParameters and UpdateMessages) while the user edits, then
''' Execute.
''' </summary>
Public Class AHDefineOverlandPreferentialNodeLink
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "member variables"
    ''' <summary>
    ''' Only used in Execute, to read the AddOutputsToMap setting before the outputs are put on the
    ''' map.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created lazily inside ParameterInfo. Validate, UpdateParameters and Execute use it without
    ''' creating it, so ParameterInfo must have run on this instance first.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Filled by Validate on its first call from ParameterInfo. Replaced by the live paramvalues
    ''' whenever UpdateParameters runs.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "DefineOverlandPreferentialNodeLink_archydro.xml"
    ''' <summary>
    ''' Stored as Long, but HelpContext narrows it with CInt; this value is within Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60080104

    ' used for Progman 
    Private m_ahdName, m_ahProjName As String
    ''' <summary>
    ''' Shared by ParameterInfo, UpdateParameters and Execute for every ApConfigGP lookup. It is
    ''' re-resolved at the start of ParameterInfo and Execute.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before it is set. It is assigned from LoadXml only when no program
    ''' manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String

    ' input parameters 
    Private m_sinkPointIndex As Integer
    ''' <summary>
    ''' Input positions are set in ParameterInfo as catchment 0, sink point 1, hydro junction 2,
    ''' hydro edge 3 and terrain 4.
    ''' </summary>
    Private m_hydroJunctionIndex As Integer
    Private m_hydroEdgeIndex As Integer
    Private m_catchmentIndex As Integer
    Private m_dbIndex As Integer
    Private m_demGridIndex As Integer

    ' output parameters
    Private m_linkIndex As Integer
    ''' <summary>
    ''' Output positions are set in ParameterInfo as preferential node 5 and preferential link 6.
    ''' </summary>
    Private m_nodeIndex As Integer
    Private m_toleranceIndex As Integer

#End Region
#Region "IGPFunction2 members"
    ''' <summary>
    ''' The same string is passed to the function factory in FullName, so changing one without the
    ''' other breaks the lookup.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "DefineOverlandPreferentialNodeLink"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Define Overland Preferential Node Link Schema"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory = New ArcHydroGPTools.AHGPFunctionFactory
            ' The factory maps the tool name to its IName, which lets the framework recreate this
            ' function.
            Return factory.GetFunctionName("DefineOverlandPreferentialNodeLink")
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves parameter rendering to the framework default.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Converts the stored Long to the Integer the interface requires.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ' The help page for the dialog if the custom GPToolDialog is not supplied
    ' This only apples to the toolbox 
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' With no custom dialog CLSID, the toolbox shows its standard dialog.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds a new parameter array on every read. Each parameter is described from the configured
    ''' ApLayer found by tag name, and its position is stored in the matching index field.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Created on the first read only. Later reads and the other members reuse the same
                ' instance.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities


                ' Looks for a program manager already attached to the map for this config file.
                ' When one is found, the project name comes from the map element.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    ' If no manager is found in the map, the XML is loaded from the application
                    ' path. The config node name comes from LoadXml, and m_ahProjName is left as
                    ' it was.
                    m_apProgMgr = New ApFramework.ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                ' local variables
                Dim aList As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim aParam As IGPParameterEdit3 = New GPParameterClass
                Dim outParam As IGPParameterEdit3 = New GPParameterClass
                Dim xmlValue As String
                Dim aLayer As ApLayer


                ' input parmaeters 
                ' in_catchment_features
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", xmlValue)
                ' Input parameters pass an empty first argument, unlike the outputs below, which
                ' pass the xmlValue from their own lookup.
                aParam = ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                aList.Add(aParam)
                ' The index is set right after Add, so it equals the element's position. Inserting
                ' a parameter above this point means renumbering every later index.
                m_catchmentIndex = 0

                ' SinkPoint
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoint", xmlValue)
                aParam = ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_sinkpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                aList.Add(aParam)
                m_sinkPointIndex = 1

                ' HydroJunction
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroJunction", xmlValue)
                aParam = ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_hydrojunction_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                aList.Add(aParam)
                m_hydroJunctionIndex = 2


                ' HydroEdge
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", xmlValue)
                aParam = ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                aList.Add(aParam)
                m_hydroEdgeIndex = 3

                ' Terrain
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", xmlValue)
                aParam = ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_terrain_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                aList.Add(aParam)
                m_demGridIndex = 4


                ' output parameters
                ' preferentialnode
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialNode", xmlValue)
                ' Output parameters are built from the xmlValue of the PreferentialNode and
                ' PreferentialLink lookups.
                outParam = ApConfigGP.GetGPParameterFromApLayer(xmlValue, aLayer, "out_preferentialnode_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                aList.Add(outParam)
                m_nodeIndex = 5

                ' preferentiallink
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialLink", xmlValue)
                outParam = ApConfigGP.GetGPParameterFromApLayer(xmlValue, aLayer, "out_preferentiallink_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                aList.Add(outParam)
                m_linkIndex = 6

                ' The seven elements are in the order given by the index fields, from 0 to 6.
                Return aList

            Catch ex As Exception 'handle exception
                ' After an exception the error is only logged. The property then returns Nothing,
                ' so Validate will try again on its next call.
                ApConfig.Write2Log(ex.ToString())
            Finally ' clean up
                ' Finally also runs after Return, so a full collection and finalizer wait happen
                ' on every read of this property.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property


    ''' <summary>
    ''' Validates the user's values against the parameter definitions. When updateValues is set, the
    ''' field requirements are refreshed first.
    ''' </summary>
    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' all the following code should be included in every Validate function
        Try
            ' The definitions are built once. Later calls reuse the array, unless UpdateParameters
            ' has replaced it.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' Runs before InternalValidate, because UpdateParameters changes the field
            ' requirements that validation then checks. It also sets m_parameters to paramvalues.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            ' The True argument asks the utilities to check the values themselves as well as the
            ' parameter definitions.
            Dim anEnumGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, anEnumGPMessages)
            Return anEnumGPMessages

        Catch ex As Exception 'handle exception
            ApConfig.Write2Log(ex.ToString())
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' An exception anywhere in validation is returned as a single error with code 2, so
            ' the tool dialog shows the message.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

#End Region

#Region "Implementation functions 10.1"
    ''' <summary>
    ''' For HydroEdge, PreferentialNode and PreferentialLink, this builds the list of fields that
    ''' must exist. It then applies that list to each parameter that already has a value.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on m_parameters points at the caller's values, and Validate will pass this
            ' array to InternalValidate.
            m_parameters = paramvalues


            Dim zApLayers As New ApLayers
            With zApLayers
                Dim zApLayer As ApLayer
                Dim aApLayer As ApLayer


                ' HydroEdge
                zApLayer = .Create("HydroEdge")

                Dim zApFields As ApFields
                Dim zApField As ApField
                zApFields = zApLayer.Fields
                ' Marked as must exist, so a HydroEdge input without ISPREFERRED is expected to
                ' fail validation.
                zApField = zApFields.Create("ISPREFERRED", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                .Add(zApLayer)


                ' reset the the input schema requirement on the input HydroEdge
                ' first we take out the GPValue from the parameters
                Dim HydroEdgeParam As IGPParameter = paramvalues.Element(m_hydroEdgeIndex)
                ' The HydroEdge value is read through the same index that ParameterInfo recorded.
                Dim aGPValue As IGPValue = m_gpUtilities.UnpackGPValue(HydroEdgeParam)


                'then we change its value
                If Not aGPValue.IsEmpty Then

                    ' The configured layer for the same tag is found again, so
                    ' UpdateGPParameterWithFields can combine the required fields with the
                    ' configuration.
                    aApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, zApLayer.TagName, "", True)
                    ApConfigGP.UpdateGPParameterWithFields(HydroEdgeParam, zApLayer, aApLayer)
                End If

                ' PreferentialNode
                zApLayer = .Create("PreferentialNode")
                '-----------------
                zApFields = zApLayer.Fields
                ' These four required fields match the PreferentialNode field list in Execute;
                ' keep both lists in sync.
                zApField = zApFields.Create("HYDROID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("SINKID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("DRAINID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("JUNCTIONID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)

                ' then we take out the GPValue from the parameters
                Dim PreferentialNodeParam As IGPParameter = paramvalues.Element(m_nodeIndex)
                ' The zApLayer reused here is the PreferentialNode definition just built. It is
                ' not added to the collection.
                aGPValue = m_gpUtilities.UnpackGPValue(PreferentialNodeParam)

                If Not aGPValue.IsEmpty Then

                    aApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, zApLayer.TagName, "", True)
                    ApConfigGP.UpdateGPParameterWithFields(PreferentialNodeParam, zApLayer, aApLayer)
                End If

                ' PreferentialLink
                zApLayer = .Create("PreferentialLink")
                '------------------
                zApFields = zApLayer.Fields
                ' These six fields match the PreferentialLink field list in Execute; a change must
                ' be made in both places.
                zApField = zApFields.Create("HYDROID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("FNID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("TNID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("FEATUREID1", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("FEATUREID2", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("ISFLIPPED", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)

                ' then we take out the GPValue from the parameters
                Dim PreferentialLinkParam As IGPParameter = paramvalues.Element(m_linkIndex)
                aGPValue = m_gpUtilities.UnpackGPValue(PreferentialLinkParam)
                ' As with the other outputs, an unset link output keeps its current definition.
                If Not aGPValue.IsEmpty Then
                    aApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, zApLayer.TagName, "", True)
                    ApConfigGP.UpdateGPParameterWithFields(PreferentialLinkParam, zApLayer, aApLayer)
                End If


            End With

        Catch ex As Exception 'handle exception
            ' Errors are logged and swallowed. Parameters handled before the failure keep their
            ' updated requirements.
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Once validation has reported an error, no further messages are changed; in every
            ' other case the messages are also left unchanged.
            If Messages.IsError() Then
                Return
            End If

        Catch ex As Exception 'handle exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Unpacks every parameter, describes the required fields of each layer, prepares input and
    ''' output layers through the configuration, and then runs ArcHydroOp. Errors are reported with
    ''' code 2 and end the run early.
    ''' </summary>
    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        ' check the input field requirement of Input Dataset

        ' Load up AH XML file and do all the initializing here
        ' Read the HydroID property of every feature class from XML
        ' Use cursor to read the Input Dataset with Layer defined in config 
        ' use apLayer.Create to create Input DataSet

        ' MAIN processing logic are separated and shouldn't be included here such as
        ' End User dialogue, parameters type conversion.  

        ' start processing
        ' NOTE: Not handling the NULL, NODATA and boundary cases for now....

        Dim sinkPoint As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim sinkPointGPValue As ESRI.ArcGIS.Geodatabase.IGPValue

        Dim hydroJunction As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim hydroJunctionGPValue As ESRI.ArcGIS.Geodatabase.IGPValue

        Dim hydroEdge As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim hydroEdgeGPValue As ESRI.ArcGIS.Geodatabase.IGPValue

        Dim catchment As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim catchmentGPValue As ESRI.ArcGIS.Geodatabase.IGPValue

        Dim terrainRaster As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim terrainRasterGPValue As ESRI.ArcGIS.Geodatabase.IGPValue

        Dim preferentialLink As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim preferentialLinkGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim preferentialNode As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim preferentialNodeGPValue As ESRI.ArcGIS.Geodatabase.IGPValue

        Dim sSR As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim outputGPValueHash As New Hashtable
        Dim zApLayers As ApLayers
        Dim zApLayer As ApLayer
        Dim zApFields As ApFields
        Dim zApField As ApField
        Dim zApLayersOut As ApLayers
        Dim errMsg As String

        Try

            ' The program manager is resolved the same way as in ParameterInfo, because Execute
            ' may run on an instance whose state was set up elsewhere.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework.ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debug As Integer
            debug = ApConfigBasic.ProgDebugLevel

            ' fill input parameters 
            sinkPoint = paramvalues.Element(m_sinkPointIndex)
            ' Each value is read at the index ParameterInfo recorded. A changed parameter order
            ' has to be made in both places.
            sinkPointGPValue = m_gpUtilities.UnpackGPValue(sinkPoint)

            hydroJunction = paramvalues.Element(m_hydroJunctionIndex)
            hydroJunctionGPValue = m_gpUtilities.UnpackGPValue(hydroJunction)

            hydroEdge = paramvalues.Element(m_hydroEdgeIndex)
            hydroEdgeGPValue = m_gpUtilities.UnpackGPValue(hydroEdge)

            catchment = paramvalues.Element(m_catchmentIndex)
            catchmentGPValue = m_gpUtilities.UnpackGPValue(catchment)

            terrainRaster = paramvalues.Element(m_demGridIndex)
            terrainRasterGPValue = m_gpUtilities.UnpackGPValue(terrainRaster)

            ' for output parameters

            preferentialLink = paramvalues.Element(m_linkIndex)
            ' Outputs are unpacked as well, so their target locations can be passed into the
            ' GPValue collection with the inputs.
            preferentialLinkGPValue = m_gpUtilities.UnpackGPValue(preferentialLink)

            preferentialNode = paramvalues.Element(m_nodeIndex)
            preferentialNodeGPValue = m_gpUtilities.UnpackGPValue(preferentialNode)


            ' check the spatial reference after the I/O is setup 
            sSR = CType(hydroEdgeGPValue, ESRI.ArcGIS.Geodatabase.IDEGeoDataset).SpatialReference

            ' The spatial reference read above from the HydroEdge value goes to
            ' GetApLayersByGPValueCollection with this collection. If the value does not implement
            ' IDEGeoDataset, the cast throws and the Catch reports it.
            zApLayers = New ApLayers
            With zApLayers
                'setting return gpvalue 
                ' SinkPoint
                zApLayer = .Create("SinkPoint")
                zApFields = zApLayer.Fields
                ' Created without the must-exist flag, unlike the fields given
                ' ApFieldMustExist.Yes.
                zApField = zApFields.Create("HYDROID")
                zApFields.Add(zApField)
                .Add(zApLayer)
                ' Hashtable.Add throws on a duplicate key, so each tag name can be added only
                ' once. The tag name is the key that links a layer to its GPValue.
                outputGPValueHash.Add(zApLayer.TagName, sinkPointGPValue)


                ' HydroJunction
                zApLayer = .Create("HydroJunction")
                zApFields = zApLayer.Fields
                zApField = zApFields.Create("HYDROID")
                zApFields.Add(zApField)
                zApField = zApFields.Create("ELEV")
                zApFields.Add(zApField)
                zApField = zApFields.Create("FTYPE")
                zApFields.Add(zApField)
                .Add(zApLayer)
                ' The HydroJunction layer asks for HYDROID, ELEV and FTYPE, none of them flagged
                ' as must exist.
                outputGPValueHash.Add(zApLayer.TagName, hydroJunctionGPValue)

                ' HydroEdge
                zApLayer = .Create("HydroEdge")
                zApFields = zApLayer.Fields
                zApField = zApFields.Create("DRAINID")
                zApFields.Add(zApField)
                ' FLOWDIR and ISPREFERRED are flagged as must exist; DRAINID and FTYPE are not.
                zApField = zApFields.Create("FLOWDIR", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("ISPREFERRED", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("FTYPE")
                zApFields.Add(zApField)
                .Add(zApLayer)
                outputGPValueHash.Add(zApLayer.TagName, hydroEdgeGPValue)

                ' Add catchment
                zApLayer = .Create("Catchment")
                zApFields = zApLayer.Fields
                zApField = zApFields.Create("HYDROID")
                zApFields.Add(zApField)
                ' Of the catchment fields, only JUNCTIONID is flagged as must exist.
                zApField = zApFields.Create("JUNCTIONID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("ISPITTED")
                zApFields.Add(zApField)
                .Add(zApLayer)
                outputGPValueHash.Add(zApLayer.TagName, catchmentGPValue)

                ' We need to setup the output layer here 
                ' Setup the Input/output related cursor and 
                ' PreferentialNode
                zApLayer = .Create("PreferentialNode", False, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.ForceCopy)
                ' The output layers are created with ForceCopy and as feature layers, and their
                ' field lists match those in UpdateParameters.
                zApFields = zApLayer.Fields
                zApField = zApFields.Create("HYDROID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("SINKID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("DRAINID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("JUNCTIONID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                .Add(zApLayer)
                ' key here is the field order
                outputGPValueHash.Add(zApLayer.TagName, preferentialNodeGPValue)


                ' PreferentialLink
                zApLayer = .Create("PreferentialLink", False, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.ForceCopy)
                ' Field order in this list matters as well, for the same reason noted on the node
                ' layer.
                zApFields = zApLayer.Fields
                zApField = zApFields.Create("HYDROID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("FNID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("TNID", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("FEATUREID1", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("FEATUREID2", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                zApField = zApFields.Create("ISFLIPPED", ApField.ApFieldMustExist.Yes)
                zApFields.Add(zApField)
                .Add(zApLayer)
                outputGPValueHash.Add(zApLayer.TagName, preferentialLinkGPValue)

                ' DEM 
                zApLayer = .Create("DEM", True)
                ' The DEM entry has no field list. Only its tag and raster value go into the
                ' collection.
                .Add(zApLayer)
                outputGPValueHash.Add(zApLayer.TagName, terrainRasterGPValue)

            End With

            ' 1 convert all the inputLayer to Enterprise format and KILL schema lock on those
            ' 2 create output layer and workspace - also use another apLayer set for output only
            ' 3 apply input GPValue to output based on XML file
            ' apLayerTagName is the key for gpValue and FieldOrder
            ' return apLayers for output layers

            zApLayersOut = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, zApLayers, outputGPValueHash, errMsg, sSR, "")
            ' A non-empty errMsg from layer preparation is reported, and the run stops before
            ' ArcHydroOp is called.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            ' call arc hydro operator to do the work
            ApHydro.ArcHydroOp.DefineOverlandPreferentialNodeLink(zApLayersOut, catchmentGPValue.GetAsText, ApConfigBasic.ProgDebugLevel, trackcancel, message, errMsg)

            ' errMsg and message is only used to pass error message 
            If errMsg <> "" Then
                ' The operator reports failures through errMsg as well as message. A non-empty
                ' errMsg skips adding outputs to the map.
                message.AddError(2, errMsg)
                Exit Sub
            End If
            ' add output to the Map
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then

                ' Outputs are added only when the utilities can add to the map and the
                ' geoprocessor setting allows it. Otherwise the parameters keep their unpacked
                ' values.
                zApLayer = zApLayersOut.GetApLayerByTagName("PreferentialNode")
                ' Builds a feature-layer value from the prepared layer's full path. Packing it
                ' back into the output parameter lets the framework see where the data was
                ' actually written.
                preferentialNodeGPValue = m_gpUtilities.CreateParameterValue(zApLayer.FullDataPathFC, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(preferentialNodeGPValue, preferentialNode)
                m_gpUtilities.AddToMap(preferentialNodeGPValue, zApLayer.Name, False, Nothing)
                ' The parameter text is set to the same full path after the value has been packed.
                preferentialNode.Value.SetAsText(zApLayer.FullDataPathFC)
                ApConfigGP.ApplySymbology(m_apProgMgr, zApLayer)

                zApLayer = zApLayersOut.GetApLayerByTagName("PreferentialLink")
                preferentialLinkGPValue = m_gpUtilities.CreateParameterValue(zApLayer.FullDataPathFC, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(preferentialLinkGPValue, preferentialLink)
                m_gpUtilities.AddToMap(preferentialLinkGPValue, zApLayer.Name, False, Nothing)
                ' Symbology is applied after AddToMap, once the layer is on the map.
                ApConfigGP.ApplySymbology(m_apProgMgr, zApLayer)

                preferentialLink.Value.SetAsText(zApLayer.FullDataPathFC)
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            ' The full exception text, including the stack trace, is both logged and reported as
            ' an error with code 2.
            message.AddError(2, ex.ToString())
        Finally
            ' Runs on success and on failure. The Nothing check covers a failure before the
            ' spatial reference was read.
            If sSR IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sSR)
                sSR = Nothing
            End If
        End Try

    End Sub

#End Region

End Class
