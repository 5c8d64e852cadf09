' Defines a geoprocessing tool that reads an input raster series layer and writes an output raster
' series layer, each carrying StartDate and EndDate fields. ParameterInfo finds or builds the
' program manager and configuration node, then turns the configured layers RasterSeries1 and
' RasterSeries2 into the input and output parameters. Validate caches those definitions on its
' first call and checks incoming values against them. Execute re-checks the values, describes both
' layers and their fields, and resolves them through ApConfigGP.GetApLayersByGPValueCollection,
' reporting problems as error messages. Execute relies on state that only ParameterInfo and
' Validate set, so they must run first.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices

''' <summary>
''' The ProgId and the class, interface and event GUIDs register the tool as a COM class so the
''' geoprocessing framework can create it.
''' </summary>
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.RasterCatalogTest"), ComClass("26710e19-f7b2-4696-8537-d3311aeb6ca1", _
    "7bdd3cae-db81-4c4f-a729-144c16810550", "b941b0d3-171c-4419-bbc6-ba15ced1df32")> _
Public Class RasterCatalogTest
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    ''' <summary>
    ''' Configuration node passed to every ApConfigGP lookup; when no program manager is found in
    ''' the map it becomes the value returned by LoadXml.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Set from the map element name only when a program manager already exists in the map;
    ''' otherwise it keeps its previous value.
    ''' </summary>
    Private m_ahProjName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Program manager shared by ParameterInfo and Execute; it is replaced on every read of
    ''' ParameterInfo.
    ''' </summary>
    Private m_apProgMgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr
    ''' <summary>
    ''' Created only inside ParameterInfo; Validate and Execute use it without creating it.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Parameter definitions cached on the first Validate; Execute validates against this cache,
    ''' not a fresh ParameterInfo.
    ''' </summary>
    Private m_parameters As IArray

    Private m_helpContextID As Long = 60020002
    Private m_geoProcessor As IGeoProcessor2

    Public Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub

    ''' <summary>
    ''' Gets the function name. The Name property is the internal name of the Function object. 
    ''' This name must be unique and does not allow spaces.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Kept equal to the name FullName hands to the function factory.
            Name = "RasterCatalogTest"
        End Get

    End Property


    ''' <summary>
    ''' The DisplayName property is the name of the Function object as it appears within ArcCatalog or ArcToolbox. 
    ''' This name doesn't need to be unique and it can include spaces.
    ''' </summary>
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "RasterCatalogTest"
        End Get
    End Property

    ''' <summary>
    ''' This function returns an IArray with the IGPParameter objects that define the input and output parameters.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo


        Get
            Dim ahtagname As String
            Try
                Dim apLayer As ESRI.PRIREFEN.ApFramework.ApLayer

                ' Created once and reused by Validate and Execute.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                'get address for ArcHydroTools
                'check if ArcHydroTools has been started
                'if no set ahdNode to ArcHydroTools.xml
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Without a manager in the current map, a new one is built and loads the XML
                ' configuration from the application path, and its return value becomes the
                ' configuration node; otherwise the project name comes from the active map.
                If m_apProgMgr Is Nothing Then
                    'not started ArcHydroTools
                    m_apProgMgr = New ApFramework.ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Else
                    'start ArcHydroTools
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap) 'MapName -this use map.name
                End If

                Dim [paramarray] As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim param As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim paramout As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                ' Both layers are looked up with the same settings apart from their tag; this one
                ' becomes the required input in_rasterseries at index 0, which Execute reads as
                ' Element(0).
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RasterSeries1", ahtagname, True, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.apUnknown, esriGeometryType.esriGeometryPoint, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.apNone, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.apNone, Nothing)
                param = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_rasterseries", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramarray].Add(param)

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RasterSeries2", ahtagname, True, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.apUnknown, esriGeometryType.esriGeometryPoint, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.apNone, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.apNone, Nothing)
                ' The output parameter sits at index 1, matching Execute's Element(1).
                paramout = ApConfigGP.GetGPParameterFromApLayer(ahtagname, apLayer, "out_rasterseries", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramarray].Add(paramout)

                ParameterInfo = [paramarray]

            Catch ex As Exception
                ' Any failure is logged and the property returns Nothing, so the tool has no
                ' parameter list.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
                ParameterInfo = Nothing
            Finally
                ' Forcing a collection and waiting for finalizers releases COM wrappers left
                ' unreferenced by the lookups before control returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Try
            'If it is the first time this is executed, the ParameterInfo should be initialized
            If m_parameters Is Nothing Then
                ' Filled only once, so later calls reuse the first set of definitions.
                m_parameters = Me.ParameterInfo
            End If

            ' updateValues is passed through, letting the framework decide whether values may be
            ' altered during validation.
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Validate = msgs

        Catch ex As Exception
            ' On an exception no messages object is returned.
            Validate = Nothing

        End Try


    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim ahMessages As IGPMessages

        Try

            ' Re-validates without updating values, since Execute must work on the values as
            ' given.
            ahMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim boolhasError As Boolean
            ' Only error severity stops the run; warnings let it continue.
            If ahMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                boolhasError = True
            End If
            If boolhasError Then
                message.AddError(2, "Parameter validation failed.")
                Return
            End If

            Dim aGPParameter As IGPParameter
            Dim in_igpval As IGPValue
            Dim out_igpval As IGPValue

            aGPParameter = paramvalues.Element(0)
            in_igpval = m_gpUtilities.UnpackGPValue(aGPParameter)

            Dim ahtolayer As Hashtable = New Hashtable
            Dim anAHTWS As ESRI.PRIREFEN.ApFramework.ApLayers
            Dim aAHTLayer As ESRI.PRIREFEN.ApFramework.ApLayer
            Dim aAHTFields As ESRI.PRIREFEN.ApFramework.ApFields
            Dim aAHTField As ESRI.PRIREFEN.ApFramework.ApField

            Dim gpstr As String
            anAHTWS = New ESRI.PRIREFEN.ApFramework.ApLayers

            'get ApLayer from RasterSeries1{in_rasterseries}
            aAHTLayer = anAHTWS.Create("RasterSeries1", True)
            aAHTFields = aAHTLayer.Fields
            aAHTField = aAHTFields.Create("StartDate", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.apMustExist)
            aAHTFields.Add(aAHTField, aAHTField.TagName)
            aAHTField = aAHTFields.Create("EndDate", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.apMustExist)
            aAHTFields.Add(aAHTField, aAHTField.TagName)
            anAHTWS.Add(aAHTLayer, aAHTLayer.TagName)

            ' The hashtable maps each layer tag to its unpacked value so the resolver can pair
            ' descriptions with data; Hashtable.Add throws on a repeated key, which the catch
            ' reports.
            ahtolayer.Add(aAHTLayer.TagName, in_igpval)

            'get ApLayer from RasterSeries2{out_rasterseries}
            aGPParameter = paramvalues.Element(1)
            out_igpval = m_gpUtilities.UnpackGPValue(aGPParameter)

            aAHTLayer = anAHTWS.Create("RasterSeries2", False)
            aAHTFields = aAHTLayer.Fields
            ' On the output layer the same two fields are created if they are missing.
            aAHTField = aAHTFields.Create("StartDate", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.apCreateIfNotExist)
            aAHTFields.Add(aAHTField, aAHTField.TagName)
            aAHTField = aAHTFields.Create("EndDate", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.apCreateIfNotExist)
            aAHTFields.Add(aAHTField, aAHTField.TagName)
            anAHTWS.Add(aAHTLayer, aAHTLayer.TagName)

            ahtolayer.Add(aAHTLayer.TagName, out_igpval)

            Dim anAHTWS_OUTLETS As ESRI.PRIREFEN.ApFramework.ApLayers

            ' Resolves the described layers against the supplied values and returns the resolved
            ' set, from which the output layer is taken by tag.
            anAHTWS_OUTLETS = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, anAHTWS, ahtolayer, gpstr, Nothing, "", False)

            aAHTLayer = anAHTWS_OUTLETS.GetApLayerByTagName("RasterSeries2")

            ' If the resolved layer is missing or not a feature layer, this line or the next
            ' throws and the catch reports it.
            Dim pFlyr As IFeatureLayer = aAHTLayer.pLayer
            Dim pFC As IFeatureClass = pFlyr.FeatureClass

            ' A non-empty gpstr after resolution is reported as an error while the run still ends
            ' normally.
            If gpstr <> "" Then
                message.AddError(2, gpstr)
            End If
        Catch ex As Exception

            ' Any exception's full text becomes an error message with code 2.
            message.AddError(2, ex.ToString)
        Finally

        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The function name is built by the tool's own factory from the same name the Name
            ' property returns.
            Dim factoryIn As IGPFunctionFactory = New AHGPFunctionFactory
            FullName = CType(factoryIn.GetFunctionName("RasterCatalogTest"), IName)

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

        'The returned object must implement ESRI.ArcGIS.esriSystem.IUID.
        'For a Layer or Toolbox this should be a Layer renderer.  
        'For Tables, Reports, and other General Datasets, 
        'this should return a DatasetProperties.
        Return Nothing

    End Function


#Region "IGPFunction2 Interface "

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get

            ' The field is a Long, so it is narrowed to the Integer the interface requires;
            ' 60020002 fits in that range.
            HelpContext = CInt(m_helpContextID)

        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"

        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself as licensed.
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Dim MetaData As String

            Return MetaData

        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves the framework's default tool dialog in place.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            'do not override the function result for this application
            Return Nothing

        End Get
    End Property
#End Region

End Class
