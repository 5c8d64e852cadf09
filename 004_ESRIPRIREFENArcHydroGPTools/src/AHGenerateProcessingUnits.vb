' A geoprocessing tool that builds processing-unit areas and rivers from a drainage line layer and
' a catchment layer. It copies both inputs to the output feature classes, merges the copied
' catchment polygons with ApConfigGP.MergePUPolygons under a minimum area, then runs Arc Hydro
' tools to assign HydroIDs, from/to nodes and next-downstream links, and finally deletes the other
' editable fields. ParameterInfo defines six parameters in a fixed order and records each position
' in an index field; Execute and UpdateParameters read paramvalues through those indexes.
' ParameterInfo also sets m_gpUtilities, m_apProgMgr, m_configNodeName and m_ahProjName, which
' Validate, UpdateParameters and Execute use afterwards, so ParameterInfo has to run on an
' instance before the others. UpdateParameters remembers the last river and catchment inputs in
' sLastRiver and sLastCat, so it only refills defaults and output properties when an input
' changes.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.WshpTools
Imports System.Runtime.InteropServices

''' <summary>
''' Implements IGPFunction2 so the geoprocessing framework can list, validate and run the tool. The
''' framework reads the descriptive properties and ParameterInfo, calls Validate repeatedly while
''' the user edits parameters, and calls Execute to run the tool.
''' </summary>
Public Class AHGenerateProcessingUnits
   Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "private members"
   ''' <summary>
   ''' File name returned by MetadataFile.
   ''' </summary>
   Private m_metaDataFile As String = "GenerateProcessingUnits_archydro.xml"
   ''' <summary>
   ''' Returned by HelpContext and converted there from Long to Integer.
   ''' </summary>
   Private m_helpContextID As Long = 60050009
   ''' <summary>
   ''' Created lazily in ParameterInfo. Validate, UpdateParameters and Execute use it without a null
   ''' check.
   ''' </summary>
   Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
   ''' <summary>
   ''' Parameter definitions given to InternalValidate. The first Validate call sets it from
   ''' ParameterInfo, and every UpdateParameters call replaces it with the live paramvalues array.
   ''' </summary>
   Private m_parameters As IArray
   ''' <summary>
   ''' Program manager taken from the current map when one exists there, otherwise built by loading
   ''' ArcHydroTools.xml from the application path.
   ''' </summary>
   Private m_apProgMgr As ApProgworkMgr
   Private m_ahdName As String
   ''' <summary>
   ''' Project name read from the map element. It is only set when a program manager was found in
   ''' the map, so it stays Nothing otherwise.
   ''' </summary>
   Private m_ahProjName As String
   ''' <summary>
   ''' Execute reads only this instance's AddOutputsToMap flag, to decide whether the outputs are
   ''' added to the map at the end.
   ''' </summary>
   Private m_geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
   ''' <summary>
   ''' Passed to GetProgMgrInMap before it is assigned on the first ParameterInfo call. It is set
   ''' from LoadXml when no manager is found in the map.
   ''' </summary>
   Private m_configNodeName As String
   ''' <summary>
   ''' Never assigned, so it keeps its default of zero, which matches the river parameter being
   ''' added first. The other indexes mirror the order of ParameterInfo.Add, so reordering
   ''' parameters means updating all of them.
   ''' </summary>
   Private m_inRiverIndex As Integer
   Private m_inCatIndex As Integer
   Private m_inROFldIndex As Integer
   Private m_outRiverIndex As Integer
   Private m_outCatIndex As Integer
   Private m_inAreaSizeIndex As Integer

   ''' <summary>
   ''' Parameter names. k_inCatFL is also the name the river order field parameter depends on.
   ''' </summary>
   Private k_inRiverFL As String = "inRiverFL"
   Private k_inCatFL As String = "inCatFL"
   Private k_inPUArea As String = "inPUAreaSize"
   Private k_outRiverFL As String = "outRiverFL"
   Private k_outCatFL As String = "outCatFL"

   ''' <summary>
   ''' Text of the catchment and river values last handled by UpdateParameters. UpdateParameters
   ''' compares against these to skip work when an input has not changed.
   ''' </summary>
   Private sLastCat As String
   Private sLastRiver As String

#End Region

#Region "ESRI GP  member"
   ''' <summary>
   ''' Must match the name FullName passes to the function factory.
   ''' </summary>
   Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
       Get
           Return "GenerateProcessingUnits"
       End Get
   End Property
   Public ReadOnly Property DisplayName() As String _
                                 Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
       Get
           Return "Generate Processing Units"
       End Get
   End Property

   ''' <summary>
   ''' Looks the tool up by name in AHGPFunctionFactory. Any exception is swallowed, and the
   ''' property then returns Nothing.
   ''' </summary>
   Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
       Get
           Try
               Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
               Return CType(factory.GetFunctionName("GenerateProcessingUnits"), ESRI.ArcGIS.esriSystem.IName)
           Catch
           End Try

       End Get
   End Property
   ''' <summary>
   ''' Returns Nothing, so parameters use no custom renderer.
   ''' </summary>
   Public Function GetRenderer(ByVal gpParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer

   End Function
   Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
       Get
           Return m_helpContextID
       End Get
   End Property
   Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
       Get
           Return "arc_hydro_toolbox.chm"
       End Get
   End Property
   Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
       ' Always reports the tool as licensed.
       Return True
   End Function
   Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
       Get
           Return m_metaDataFile
       End Get
   End Property
   Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
       Get
           ' Nothing tells the framework to use its standard parameter dialog.
           DialogCLSID = Nothing
       End Get
   End Property

   ''' <summary>
   ''' Builds the six parameter definitions in the order the index fields assume: river, catchment,
   ''' river order field, minimum area, output river, output area. Each layer parameter takes its
   ''' defaults from the Arc Hydro configuration when the layer is described there.
   ''' </summary>
   Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
       Get
           ''Define your parameters here
           ''Parameters pass into a gp object work as a variant array of IGPParameter
           Dim pCfgNodeName As String
           ' A new array is built on every call. When any step throws, the property returns
           ' Nothing instead of a partial list.
           ParameterInfo = New ArrayClass
           Try
               If m_gpUtilities Is Nothing Then
                   m_gpUtilities = New GPUtilities
               End If

               ' Reuses the program manager attached to the current map. Without one, the manager
               ' loads the XML configuration file, and LoadXml supplies the config node name used
               ' by every later lookup.
               m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
               If m_apProgMgr Is Nothing Then
                   m_apProgMgr = New ApProgworkMgr
                   m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                   m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
               Else
                   ' The map element name becomes the project name used to look up layers in the
                   ' configuration.
                   m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
               End If

               ''input river
               Dim inRiverFLapLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", pCfgNodeName)
               ' When the configuration has no DrainageLine layer, this builds a default polyline
               ' vector description and lets GetAHTargetLocation fill in its location from the
               ' config node and project.
               If inRiverFLapLayer Is Nothing Then
                   inRiverFLapLayer = New ApLayer
                   inRiverFLapLayer.Name = "DrainageLine"
                   inRiverFLapLayer.LayerType = ApLayer.ApLayerType.EnumVector
                   inRiverFLapLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                   ApConfigGP.GetAHTargetLocation(m_configNodeName, inRiverFLapLayer, m_ahProjName)
               End If
               ' Input layer parameters pass an empty config node name and are required.
               Dim gpParam As GPParameter = ApConfigGP.GetGPParameterFromApLayer("", inRiverFLapLayer, k_inRiverFL, esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
               ' The GPParameter is added through its IGPParameterEdit3 interface.
               Dim parameterEdit As IGPParameterEdit3 = gpParam
               ParameterInfo.Add(parameterEdit)

               ''input catchment
               Dim inCatFLapLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", pCfgNodeName)
               ' Same default-building path as the river, but for the Catchment polygon layer.
               If inCatFLapLayer Is Nothing Then
                   inCatFLapLayer = New ApLayer
                   inCatFLapLayer.Name = "Catchment"
                   inCatFLapLayer.LayerType = ApLayer.ApLayerType.EnumVector
                   inCatFLapLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                   ApConfigGP.GetAHTargetLocation(m_configNodeName, inCatFLapLayer, m_ahProjName)
               End If

               gpParam = ApConfigGP.GetGPParameterFromApLayer("", inCatFLapLayer, k_inCatFL, esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
               parameterEdit = gpParam
               ParameterInfo.Add(parameterEdit)
               m_inCatIndex = 1

               ''input RO field of the input catchment
               parameterEdit = ApConfigGP.GetGPParameterField(ApConfigGP.ReturnNumericFieldDomain, "", "RiverOrderField", "River Order Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
               ' The dependency ties this field parameter to the catchment parameter, so its field
               ' choices come from whichever catchment is selected, limited by the domain from
               ' ReturnNumericFieldDomain.
               parameterEdit.AddDependency(k_inCatFL)
               ParameterInfo.Add(parameterEdit)
               m_inROFldIndex = 2

               ''input area of most detailed PU area
               gpParam = ApConfigGP.GetGPParameterDouble(0, 0, k_inPUArea, "Minimum Area for Processing Units", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, -999)
               ' Minimum area parameter. UpdateParameters may overwrite its value from the
               ' catchment's Shape_Area statistics, and Execute accepts only a value that parses
               ' as a number greater than zero.
               parameterEdit = gpParam
               ParameterInfo.Add(parameterEdit)
               m_inAreaSizeIndex = 3
               ''output processing unit river
               Dim outRiverFLapLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PURiver", pCfgNodeName)
               ' When PURiver is not configured, the default description is built here.
               ' pCfgNodeName takes the location returned by GetAHTargetLocation, and the output
               ' parameter below uses it.
               If outRiverFLapLayer Is Nothing Then
                   outRiverFLapLayer = New ApLayer
                   outRiverFLapLayer.Name = "PURiver"
                   outRiverFLapLayer.LayerType = ApLayer.ApLayerType.EnumVector
                   outRiverFLapLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                   pCfgNodeName = ApConfigGP.GetAHTargetLocation(m_configNodeName, outRiverFLapLayer, m_ahProjName)
               End If
               ' Output parameters pass pCfgNodeName. When the layer was found in the
               ' configuration, this is whatever value the earlier calls left in that variable.
               gpParam = ApConfigGP.GetGPParameterFromApLayer(pCfgNodeName, outRiverFLapLayer, k_outRiverFL, esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
               ParameterInfo.Add(gpParam)
               m_outRiverIndex = 4

               ''output processing unit area
               Dim outCatFLapLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PUArea", pCfgNodeName)
               ' Same handling for the PUArea polygon output, ending at index 5.
               If outCatFLapLayer Is Nothing Then
                   outCatFLapLayer = New ApLayer
                   outCatFLapLayer.Name = "PUArea"
                   outCatFLapLayer.LayerType = ApLayer.ApLayerType.EnumVector
                   outCatFLapLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                   pCfgNodeName = ApConfigGP.GetAHTargetLocation(m_configNodeName, outCatFLapLayer, m_ahProjName)
               End If
               gpParam = ApConfigGP.GetGPParameterFromApLayer(pCfgNodeName, outCatFLapLayer, k_outCatFL, esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
               ParameterInfo.Add(gpParam)
               m_outCatIndex = 5

           Catch ex As Exception
               ' Logs the failure. The property then returns Nothing, so the framework gets no
               ' parameter list.
               ApConfig.Write2Log(ex.ToString)
               ParameterInfo = Nothing
           Finally
               ' Forces a collection and waits for finalizers, so the runtime wrappers created
               ' while building the list are finalized before the property returns.
               System.GC.Collect()
               System.GC.WaitForPendingFinalizers()
           End Try

           Exit Property

       End Get
   End Property

   Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
       Try
           ' On the first call the parameter definitions come from ParameterInfo, which also
           ' creates m_gpUtilities used just below.
           If m_parameters Is Nothing Then
               m_parameters = ParameterInfo
           End If
           '' For custom dialogs, additional validation is handled internally within the dialog. 
           '' For custom functions, switch on updateValues and call UpdateParameters and UpdateMessages on the function object. 
           If (updateValues) Then
               ' UpdateParameters replaces m_parameters with paramvalues. From then on,
               ' InternalValidate checks the live values against that same array.
               UpdateParameters(paramvalues, envMgr)
           End If
           ' InternalValidate checks the values and returns the messages. UpdateMessages then gets
           ' a chance to adjust them before they are returned.
           Dim errors As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
           UpdateMessages(paramvalues, envMgr, errors)

           Return errors
       Catch ex As Exception
           ApConfig.Write2Log(ex.ToString())
           ' An exception becomes a single error message with code 2 and the exception text. The
           ' framework therefore always receives a message object.
           Dim errMsgs As IGPMessages = New GPMessagesClass
           errMsgs.AddError(2, ex.Message)
           Return errMsgs
       End Try


   End Function

   ''' <summary>
   ''' Reads and checks the parameters, then maps the four layers to Arc Hydro layer descriptions
   ''' with required fields. It copies the catchments to PUArea and the drainage lines to PURiver,
   ''' and merges the area copy against the river copy. It then runs the Arc Hydro attribute tools
   ''' on the copies and deletes their other fields. Each failed step adds an error and returns,
   ''' leaving any outputs already written in place.
   ''' </summary>
   Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
       Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
       Dim bAddResulttoMap As Boolean
       Dim strMsg As String
       ' Starting tick count for the timing messages, which are written when debug bit 1 is set.
       ' It is reset after each timed step.
       Dim pLastTickCount As Long = DateTime.Now.Ticks
       Dim bresults As Boolean
       Dim sTmp As String

       Dim dBUArea As Double
       Dim bOKBUSize As Boolean
       Dim gpValue1 As ESRI.ArcGIS.Geodatabase.IGPValue
       Dim gpValue2 As ESRI.ArcGIS.Geodatabase.IGPValue
       Dim gpValue3 As ESRI.ArcGIS.Geodatabase.IGPValue
       Dim gpValue4 As ESRI.ArcGIS.Geodatabase.IGPValue
       Dim gpValue5 As ESRI.ArcGIS.Geodatabase.IGPValue
       Dim riverOrderField As String
       Dim gpParameter1 As IGPParameter
       Dim gpParameter2 As IGPParameter
       Dim gpParameter3 As IGPParameter
       Dim gpParameter4 As IGPParameter
       Dim gpParameter5 As IGPParameter
       Dim gpParameter6 As IGPParameter
       Dim sSpRef As ISpatialReference

       Try
           'Get parameters
           gpParameter1 = paramvalues.Element(m_inRiverIndex)
           gpValue1 = m_gpUtilities.UnpackGPValue(gpParameter1)

           gpParameter2 = paramvalues.Element(m_inCatIndex)
           gpValue2 = m_gpUtilities.UnpackGPValue(gpParameter2)
           gpParameter3 = paramvalues.Element(m_inROFldIndex)
           riverOrderField = m_gpUtilities.UnpackGPValue(gpParameter3).GetAsText
           ' An empty river order field name stops the run before any data is touched.
           If riverOrderField = "" Then
               sTmp = "Input RiverOrder Field name not set."
               message.AddError(2, sTmp)
               Return
           End If
           gpParameter4 = paramvalues.Element(m_inAreaSizeIndex)
           gpValue3 = m_gpUtilities.UnpackGPValue(gpParameter4)
           ' An empty value, text that does not parse, and zero or negative values are all
           ' rejected. For example, "2500000" passes, while "0", "-999" and "abc" each stop with
           ' an error quoting the text.
           bOKBUSize = Not gpValue3.IsEmpty
           If bOKBUSize Then
               bOKBUSize = Double.TryParse(gpValue3.GetAsText, dBUArea)
               If bOKBUSize Then
                   bOKBUSize = (dBUArea > 0)
               End If
           End If
           If Not bOKBUSize Then
               sTmp = "Invalid minimum Processing Unit Area Size " & gpValue3.GetAsText & "."
               message.AddError(2, sTmp)
               Return
           End If

           gpParameter5 = paramvalues.Element(m_outRiverIndex)
           gpParameter6 = paramvalues.Element(m_outCatIndex)
           ' gpValue5 holds the output river and gpValue4 the output area. This is the reverse of
           ' their parameter order, which matters when they are packed back at the end.
           gpValue5 = m_gpUtilities.UnpackGPValue(gpParameter5)
           gpValue4 = m_gpUtilities.UnpackGPValue(gpParameter6)

           'Now create new projection for the target feature class
           sSpRef = CType(gpValue2, ESRI.ArcGIS.Geodatabase.IDEGeoDataset).SpatialReference
           ' sSpRef, read just above from the catchment dataset, is later handed to
           ' GetApLayersByGPValueCollection with these layer descriptions. It is released in the
           ' outer Finally.
           Dim pApLayers As ApLayers
           pApLayers = New ApLayers
           Dim pValueTable As Hashtable
           pValueTable = New Hashtable()
           Dim sErrDescrp As String
           Dim pApLayer As ApLayer
           Dim pApFields As ApFields
           Dim pApField As ApField
           Dim pFromFC As IFeatureClass
           Dim pToFC As IFeatureClass
           Dim pApLayerRiver As ApLayer
           Dim pApLayerArea As ApLayer
           Dim apGridFld As ApField
           Dim apGridFld0 As ApField
           Dim apNextDwnFld As ApField
           '2D River
           pApLayer = pApLayers.Create("DrainageLine", True)
           ' The DrainageLine description requires GRIDID and HYDROID to exist in the input.
           pApFields = pApLayer.Fields
           pApField = pApFields.Create("GRIDID", ApField.ApFieldMustExist.EnumMustExist)
           pApFields.Add(pApField, pApField.TagName)
           pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.EnumMustExist)
           pApFields.Add(pApField, pApField.TagName)
           pApLayers.Add(pApLayer, pApLayer.TagName)
           ' The value table is keyed by each description's tag name and maps it to the user's GP
           ' value. GetApLayersByGPValueCollection uses it to bind each description to real data.
           pValueTable.Add(pApLayer.TagName, gpValue1)
           '2D Catchment
           pApLayer = pApLayers.Create("Catchment", True)
           pApFields = pApLayer.Fields
           ' The Catchment description requires GRIDID, HYDROID, NEXTDOWNID and a river order
           ' field. The field names are read back by tag after binding and passed to the merge.
           apGridFld0 = pApFields.Create("GRIDID", ApField.ApFieldMustExist.EnumMustExist)
           pApFields.Add(apGridFld0, apGridFld0.TagName)
           apGridFld = pApFields.Create("HYDROID", ApField.ApFieldMustExist.EnumMustExist)
           pApFields.Add(apGridFld, apGridFld.TagName)
           apNextDwnFld = pApFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.EnumMustExist)
           pApFields.Add(apNextDwnFld, apNextDwnFld.TagName)
           pApField = pApFields.Create("RIVERORDER", ApField.ApFieldMustExist.EnumMustExist)
           ' The river order field keeps the tag RIVERORDER but takes the user's chosen name, so
           ' lookups by tag still find it.
           pApField.Name = riverOrderField
           pApFields.Add(pApField, pApField.TagName)
           pApLayers.Add(pApLayer, pApLayer.TagName)
           pValueTable.Add(pApLayer.TagName, gpValue2)
           'PUArea
           pApLayer = pApLayers.Create("PUArea", False, ApLayer.ApLayerType.EnumVector, ApLayer.ApLayerCreation.EnumUseExisting)
           pApFields = pApLayer.Fields
           apGridFld = pApFields.Create("HYDROID", ApField.ApFieldMustExist.EnumCreateIfNotExist)
           pApFields.Add(apGridFld, apGridFld.TagName)
           apGridFld = pApFields.Create("ISHEAD", ApField.ApFieldMustExist.EnumCreateIfNotExist)
           pApFields.Add(apGridFld, apGridFld.TagName)
           pApLayers.Add(pApLayer, pApLayer.TagName)
           pValueTable.Add(pApLayer.TagName, gpValue4)
           'PU River
           pApLayer = pApLayers.Create("PURiver", False, ApLayer.ApLayerType.EnumVector, ApLayer.ApLayerCreation.EnumUseExisting)
           pApFields = pApLayer.Fields
           apGridFld = pApFields.Create("HYDROID", ApField.ApFieldMustExist.EnumCreateIfNotExist)
           pApFields.Add(apGridFld, apGridFld.TagName)
           apGridFld = pApFields.Create("FROM_NODE", ApField.ApFieldMustExist.EnumCreateIfNotExist)
           pApFields.Add(apGridFld, apGridFld.TagName)
           apGridFld = pApFields.Create("TO_NODE", ApField.ApFieldMustExist.EnumCreateIfNotExist)
           pApFields.Add(apGridFld, apGridFld.TagName)
           apGridFld = pApFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.EnumCreateIfNotExist)
           pApFields.Add(apGridFld, apGridFld.TagName)
           apGridFld = pApFields.Create("DRAINID", ApField.ApFieldMustExist.EnumCreateIfNotExist)
           pApFields.Add(apGridFld, apGridFld.TagName)
           pApLayers.Add(pApLayer, pApLayer.TagName)
           pValueTable.Add(pApLayer.TagName, gpValue5)

           ' Returns the bound layer set. A non-empty sErrDescrp signals failure, and its text
           ' becomes the error.
           pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pValueTable, sErrDescrp, sSpRef)
           If sErrDescrp <> "" Then
               message.AddError(2, sErrDescrp)
               Return
           End If
           Dim apLayerTmp As ApLayer
           Dim pCatchFC As IFeatureClass
           Dim pGridFld As ApField
           Dim pNextDwnFld As ApField
           apLayerTmp = pApLayers.GetApLayerByTagName("Catchment")
           pCatchFC = CType(apLayerTmp.pLayer, IFeatureLayer).FeatureClass
           pNextDwnFld = apLayerTmp.Fields.GetApFieldByTagName("NEXTDOWNID")
           pGridFld = apLayerTmp.Fields.GetApFieldByTagName("GRIDID")
           ' Checked again against the bound catchment feature class, so a field name that is
           ' absent there stops the run with a named error.
           If pCatchFC.Fields.FindField(riverOrderField) < 0 Then
               sErrDescrp = "Required field: " & riverOrderField & " does not exist in " & pCatchFC.AliasName & "."
               message.AddError(2, sErrDescrp)
               Return
           End If
           pApLayerArea = pApLayers.GetApLayerByTagName("PUArea")
           pApLayerRiver = pApLayers.GetApLayerByTagName("PURiver")

           ' Copies the whole catchment feature class to the PUArea location, and the merge then
           ' works on this copy. The timing message appears only when bit 1 of ProgDebugLevel is
           ' set: 3 prints it, 2 does not.
           bresults = ApConfigGP.CopyFCGP(pCatchFC, pApLayerArea.FullDataPathFC, trackcancel)
           If Not message Is Nothing Then
               If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                   strMsg = "Copy PU area to " & pApLayerArea.FullDataPathFC & " ddt=" & ApConfigBasic.GetDSMsg(pLastTickCount)
                   message.AddMessage(strMsg)
                   pLastTickCount = DateTime.Now.Ticks
               End If
           End If
           If Not bresults Then
               sErrDescrp = "Failed copy data to " & pApLayerArea.FullDataPathFC & "."
               message.AddError(2, sErrDescrp)
               Return
           End If

           apLayerTmp = pApLayers.GetApLayerByTagName("DrainageLine")
           Dim pFeatureClass As IFeatureClass = CType(apLayerTmp.pLayer, IFeatureLayer).FeatureClass
           apGridFld0 = apLayerTmp.Fields.GetApFieldByTagName("GRIDID")
           ' Copies the drainage lines to the PURiver location. apGridFld0 now holds the drainage
           ' line GRIDID field, which the merge uses instead of the catchment field stored in it
           ' earlier.
           bresults = ApConfigGP.CopyFCGP(pFeatureClass, pApLayerRiver.FullDataPathFC, trackcancel)
           If Not message Is Nothing Then
               If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                   strMsg = "Copy PU River to " & pApLayerRiver.FullDataPathFC & " ddt=" & ApConfigBasic.GetDSMsg(pLastTickCount)
                   message.AddMessage(strMsg)
                   pLastTickCount = DateTime.Now.Ticks
               End If
           End If
           If Not bresults Then
               sErrDescrp = "Failed copy data to " & pApLayerRiver.FullDataPathFC & "."
               message.AddError(2, sErrDescrp)
               Return
           End If

           ' Reopens both copies by path, so all later edits go to the outputs and not to the
           ' inputs.
           pFromFC = m_gpUtilities.OpenFeatureClassFromString(pApLayerRiver.FullDataPathFC)
           pToFC = m_gpUtilities.OpenFeatureClassFromString(pApLayerArea.FullDataPathFC)
           If pFromFC Is Nothing Then
               sErrDescrp = "Cannot open data from " & pApLayerRiver.FullDataPathFC & "."
               message.AddError(2, sErrDescrp)
               Return
           End If
           If pToFC Is Nothing Then
               sErrDescrp = "Cannot open data from " & pApLayerArea.FullDataPathFC & "."
               message.AddError(2, sErrDescrp)
               Return
           End If
           ' Merges the PU area copy using the PU river copy, the minimum area, the catchment and
           ' drainage GRIDID field names, the catchment NEXTDOWNID field and the river order
           ' field. It uses the program manager from ApConfigWork and reads strMsg afterwards for
           ' an error text.
           bresults = ApConfigGP.MergePUPolygons(ApConfigWork.pApProgMgr, _
                                                 pToFC, pFromFC, _
                                                 dBUArea, _
                                                 pGridFld.Name, _
                                                 apGridFld0.Name, _
                                                 pNextDwnFld.Name, _
                                                 riverOrderField, _
                                                 trackcancel, _
                                                 message, _
                                                 strMsg)
           ' Uses the merge's own message when it supplied one, and a generic text otherwise.
           If Not bresults Then
               If strMsg <> "" Then
                   sErrDescrp = strMsg
               Else
                   sErrDescrp = "Error while generating Processing Units."
               End If
               message.AddError(2, sErrDescrp)
               Return
           End If
           ' Process: Assign HydroID
           Try
               ' A separate GeoProcessor has AddOutputsToMap switched off, so the chained tool
               ' runs below add no layers. The saved setting is restored in Finally.
               pGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
               bAddResulttoMap = pGeoProcessor.AddOutputsToMap
               pGeoProcessor.AddOutputsToMap = False
               Dim v As New VarArrayClass
               v.Add(pApLayerArea.FullDataPathFC)
               v.Add("OVERWRITE_YES")
               ' Assigns HydroIDs to both outputs, overwriting existing values.
               pGeoProcessor.Execute("AssignHydroID_archydro", v, trackcancel)

               v = New VarArrayClass
               v.Add(pApLayerRiver.FullDataPathFC)
               v.Add("OVERWRITE_YES")
               pGeoProcessor.Execute("AssignHydroID_archydro", v, trackcancel)
               'GenerateFNodeTNode_archydro
               v = New VarArrayClass
               v.Add(pApLayerRiver.FullDataPathFC)
               ' Generates from/to nodes on the PU river. FindNextDownstreamLine runs only after
               ' those node fields are filled.
               pGeoProcessor.Execute("GenerateFNodeTNode_archydro", v, trackcancel)

               'FindNextDownstreamLine_archydro
               v = New VarArrayClass
               v.Add(pApLayerRiver.FullDataPathFC)
               pGeoProcessor.Execute("FindNextDownstreamLine_archydro", v, trackcancel)

               Dim pField1 As IField
               Dim sFields As String
               ''Delete fields from PU Area
               sFields = ""
               ' Collects every editable field except HYDROID, ISHEAD and the shape field into a
               ' semicolon list; name comparison ignores case and surrounding spaces. For example,
               ' editable Shape, HYDROID, ISHEAD, GRIDID and AREA give "GRIDID;AREA". The loop
               ' counter is the shared ApConfigWork.i.
               For ApConfigWork.i = 0 To pToFC.Fields.FieldCount - 1
                   pField1 = pToFC.Fields.Field(ApConfigWork.i)
                   If pField1.Editable AndAlso (Trim(UCase(pField1.Name)) <> "HYDROID" And Trim(UCase(pField1.Name)) <> "ISHEAD" And pField1.Name <> pToFC.ShapeFieldName) Then
                       If sFields = "" Then
                           sFields = pField1.Name
                       Else
                           sFields = sFields & ";" & pField1.Name
                       End If
                   End If
               Next
               ' DeleteField_management is run only when at least one field was collected.
               If sFields <> "" Then
                   v = New VarArrayClass
                   v.Add(pApLayerArea.FullDataPathFC)
                   v.Add(sFields)
                   pGeoProcessor.Execute("DeleteField_management", v, trackcancel)
               End If
               ''Delete fields from PU River
               sFields = ""
               ' The PU river keeps HYDROID, NEXTDOWNID, FROM_NODE and TO_NODE, plus the field
               ' matching the area class's shape field name. Every other editable field is listed,
               ' including DRAINID.
               For ApConfigWork.i = 0 To pFromFC.Fields.FieldCount - 1
                   pField1 = pFromFC.Fields.Field(ApConfigWork.i)
                   If pField1.Editable AndAlso (Trim(UCase(pField1.Name)) <> "HYDROID" And Trim(UCase(pField1.Name)) <> "NEXTDOWNID" And Trim(UCase(pField1.Name)) <> "FROM_NODE" And Trim(UCase(pField1.Name)) <> "TO_NODE" And pField1.Name <> pToFC.ShapeFieldName) Then
                       If sFields = "" Then
                           sFields = pField1.Name
                       Else
                           sFields = sFields & ";" & pField1.Name
                       End If
                   End If
               Next
               If sFields <> "" Then
                   v = New VarArrayClass
                   v.Add(pApLayerRiver.FullDataPathFC)
                   v.Add(sFields)
                   pGeoProcessor.Execute("DeleteField_management", v, trackcancel)
               End If
           Catch ex As Exception
               ' Any failure in the chained tools is reported with the exception text and ends the
               ' run.
               message.AddError(-422, "AHMergePU: " & ex.ToString)
               Return
           Finally
               pGeoProcessor.AddOutputsToMap = bAddResulttoMap
           End Try
           ' Get the layer's file path and use it as a parameter value.
           If m_gpUtilities.CanAddToMap() Then
               If m_geoProcessor.AddOutputsToMap Then
                   gpValue4 = m_gpUtilities.CreateParameterValue(pApLayerArea.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                   m_gpUtilities.PackGPValue(gpValue4, gpParameter6)
                   m_gpUtilities.AddToMap(gpValue4, pApLayerArea.Name, False)
                   gpValue5 = m_gpUtilities.CreateParameterValue(pApLayerRiver.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                   m_gpUtilities.PackGPValue(gpValue5, gpParameter5)
                   m_gpUtilities.AddToMap(gpValue5, pApLayerRiver.Name, False)
               End If
           End If

       Catch ex As Exception
           ' Unexpected failures anywhere in Execute become a single error message.
           message.AddError(-422, "AHMergePU: " & ex.ToString)
       Finally
           ' Releases the runtime wrapper of the spatial reference on every exit path, including
           ' the early returns.
           If Not sSpRef Is Nothing Then
               Marshal.ReleaseComObject(sSpRef)
               sSpRef = Nothing
           End If
       End Try
   End Sub
   Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
   End Sub

   Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object
   End Function

   Public Function IsLicensed1() As Boolean
   End Function

   Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
       ' Adds no messages of its own. An exception from the IGPMessage cast or the IsError call is
       ' logged and ignored.
       Try
           CType(Messages, IGPMessage).IsError()
       Catch ex As Exception
           ApConfig.Write2Log(ex.ToString())
       End Try


   End Sub
   ' Updates based on selected layer and sets renderer to be fed to parameter
   Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
       Try
           Dim riverOrderField As String
           Dim dBUArea As Double
           Dim gpValue1 As ESRI.ArcGIS.Geodatabase.IGPValue
           Dim gpValue2 As ESRI.ArcGIS.Geodatabase.IGPValue
           Dim gpValue3 As ESRI.ArcGIS.Geodatabase.IGPValue
           Dim gpParameter1 As IGPParameter
           Dim gpParameter2 As IGPParameter
           Dim gpParameter3 As IGPParameter
           Dim gpParameter4 As IGPParameter
           Dim gpParameter5 As IGPParameter
           Dim gpParameter6 As IGPParameter
           Dim riverOrderDerisedField As String = "RiverOrder"
           Dim pFCCat As IFeatureClass
           Dim pFCRiver As IFeatureClass
           Dim pInRiverOrderFld As IGPParameterEdit3
           Dim pInInCatOrderFld As IGPParameterEdit3


           ' From here on, Validate's InternalValidate call uses these live values as the
           ' parameter list.
           m_parameters = paramvalues

           gpParameter1 = paramvalues.Element(m_inRiverIndex)
           gpValue1 = m_gpUtilities.UnpackGPValue(gpParameter1)
           ' Resolves the river input as a feature layer or a feature class path. A failed open
           ' leaves pFCRiver as Nothing, and the output river update is then skipped.
           If Not gpValue1.IsEmpty Then
               If TypeOf gpValue1 Is ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer Or TypeOf gpValue1 Is IDEFeatureClass Then
                   If TypeOf gpValue1 Is ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer Then
                       pFCRiver = CType(m_gpUtilities.DecodeLayer(gpValue1), IFeatureLayer).FeatureClass
                       Dim lyrDataset As IDataset = CType(pFCRiver, IDataset)
                   Else
                       Try
                           pFCRiver = ApConfigGP.OpenFeatureClass(m_gpUtilities, gpValue1.GetAsText)
                       Catch ex As Exception
                       End Try
                   End If
               End If
               ' Runs only when the river text differs from the last one handled. Output river
               ' properties are derived from the input through UpdateOutputProperties and packed
               ' back into the parameter.
               If Not pFCRiver Is Nothing AndAlso ((Not gpValue1.IsEmpty) AndAlso (sLastRiver <> gpValue1.GetAsText)) Then
                   sLastRiver = gpValue1.GetAsText
                   gpParameter5 = paramvalues.Element(m_outRiverIndex)
                   pInRiverOrderFld = gpParameter5
                   gpValue2 = m_gpUtilities.UnpackGPValue(gpParameter5)
                   ApConfigGP.UpdateOutputProperties(pEnvMgr, gpValue1, gpValue2)
                   m_gpUtilities.PackGPValue(gpValue2, pInRiverOrderFld)
               End If
           End If
           gpParameter2 = paramvalues.Element(m_inCatIndex)
           gpValue2 = m_gpUtilities.UnpackGPValue(gpParameter2)
           ' With no catchment chosen, nothing below runs, so the area default, river order field
           ' and output area stay unchanged.
           If gpValue2.IsEmpty Then
               Exit Sub
           End If
           gpParameter4 = paramvalues.Element(m_inAreaSizeIndex)
           gpValue3 = m_gpUtilities.UnpackGPValue(gpParameter4)
           gpParameter3 = paramvalues.Element(m_inROFldIndex)
           gpValue1 = m_gpUtilities.UnpackGPValue(gpParameter3)
           Dim pInROFldParam As IGPParameterEdit3
           pInROFldParam = gpParameter3
           riverOrderField = gpValue1.GetAsText

           ' Resolves the catchment the same way as the river. A failed open is ignored, leaving
           ' pFCCat as Nothing.
           If TypeOf gpValue2 Is ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer Or TypeOf gpValue2 Is IDEFeatureClass Then
               If TypeOf gpValue2 Is ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer Then
                   pFCCat = CType(m_gpUtilities.DecodeLayer(gpValue2), IFeatureLayer).FeatureClass
               Else
                   Try
                       pFCCat = ApConfigGP.OpenFeatureClass(m_gpUtilities, gpValue2.GetAsText)
                   Catch ex As Exception
                   End Try
               End If
           End If
           ' Refills the defaults when the catchment changed, or when it is unchanged but the area
           ' is still "0" or the river order field is empty. Reselecting the same catchment with
           ' an area of 5000 and a field set does nothing.
           If (Not pFCCat Is Nothing) AndAlso ((sLastCat <> gpValue2.GetAsText) Or (sLastCat = gpValue2.GetAsText And (gpValue3.GetAsText = "0" Or gpValue1.GetAsText = ""))) Then
               sLastCat = gpValue2.GetAsText
               ' Only a catchment with a Shape_Area field gets an area default. The statistic from
               ' GetStats is formatted with no decimals, so 1234.6 becomes "1235".
               If pFCCat.Fields.FindField("Shape_Area") >= 0 Then
                   ApConfig.GetStats(CType(pFCCat, ITable), "Shape_Area", 0, 0, dBUArea, 0)
                   gpValue3.SetAsText(Format(dBUArea, "0"))
                   m_gpUtilities.PackGPValue(gpValue3, gpParameter4)
               End If
               ' When the chosen field is missing from the catchment, the parameter switches to
               ' the catchment's RIVERORDER field if one exists; otherwise the field value is
               ' cleared.
               If pFCCat.Fields.FindField(riverOrderField) = -1 Then
                   If pFCCat.Fields.FindField("RIVERORDER") > -1 Then
                       Dim gpStrValue As IGPString
                       gpStrValue = New GPString
                       gpStrValue.Value = riverOrderDerisedField
                       pInROFldParam.Value = pFCCat.Fields.Field(pFCCat.Fields.FindField("RIVERORDER"))
                   Else
                       gpValue1.SetAsText("")
                       m_gpUtilities.PackGPValue(gpValue1, gpParameter3)
                   End If
               End If

               ' The output area's properties are derived from the catchment input through
               ' UpdateOutputProperties and packed back into the output parameter.
               gpParameter6 = paramvalues.Element(m_outCatIndex)
               pInInCatOrderFld = gpParameter6
               gpValue3 = m_gpUtilities.UnpackGPValue(gpParameter6)
               ApConfigGP.UpdateOutputProperties(pEnvMgr, gpValue2, gpValue3)
               m_gpUtilities.PackGPValue(gpValue3, pInInCatOrderFld)
           End If
       Catch ex As Exception
           'just ignore the problem
       End Try

   End Sub

   Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
       ' Forwards to Validate with the same arguments.
       Return Validate(paramvalues, updateValues, envMgr)
   End Function
#End Region

End Class
