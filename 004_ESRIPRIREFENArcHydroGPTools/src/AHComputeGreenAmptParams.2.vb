' Defines a geoprocessing tool that passes a subwatershed feature class and six optional rasters
' to ArcHydroOp.GreenAmptParameters. ParameterInfo builds an eight-entry parameter list from
' layers named in the Arc Hydro configuration. Validate and UpdateParameters keep the derived
' output feature class in step with the chosen input. Execute revalidates, swaps in configured
' layers for inputs that fail, and then runs the computation. All three methods rely on the same
' positions 0 to 7, so reordering one list means changing the others.
Imports System.Drawing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Editor

#Region "ClassName"
''' <summary>
''' The fixed Guid and ProgId identify the tool to COM, and ClassInterfaceType.None exposes it only
''' through the interfaces it implements, so changing either breaks registrations that refer to
''' them.
''' </summary>
<Guid("29ce01b9-742b-4257-b892-f78941914a0d"), ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHComputeGreenAmptParams")> _
Public Class AHComputeGreenAmptParams
    Implements IGPFunction2
#End Region

#Region "Private data members"
    Private m_CommandName As String
    Private m_DisplayName As String
    ' the filename must be the fill name (included extension) of the metadata file, 
    ' otherwise you do not see the metadata of your function in the toolbox
    Private m_metaDataFile As String = "ComputeGreenAmptParameters_archydro.xml"
    ''' <summary>
    ''' Reassigned by both ParameterInfo and Execute, either to the manager found in the open map or
    ''' to a new one loaded from ArcHydroTools.xml. UpdateParameters reads it as the last of those
    ''' calls left it.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' m_configNodeName is the node returned by LoadXml and is fed back into GetProgMgrInMap on
    ''' later lookups; m_ahdName holds the full path of the XML file that was loaded.
    ''' </summary>
    Private m_configNodeName, m_ahdName As String
    ''' <summary>
    ''' Name of the open map's element; it is only set when a progress manager was found in a map,
    ''' otherwise the configuration lookups receive whatever it held before, Nothing at first.
    ''' </summary>
    Private m_ahProjName As String
    'context ID in arc_hydro_toolbox.chm
    Private m_helpContextID As Long = 60060203
    ''' <summary>
    ''' Used only in Execute, to switch off AddOutputsToMap around the computation and restore it
    ''' afterwards.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, Execute and UpdateParameters dereference it
    ''' without a check, so ParameterInfo must have been read first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities3
    ''' <summary>
    ''' Array passed to InternalValidate as the parameter definitions; filled from ParameterInfo on
    ''' the first Validate call and replaced by the incoming values array whenever UpdateParameters
    ''' runs.
    ''' </summary>
    Private m_parameters As IArray
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Creates the GeoProcessor whose AddOutputsToMap flag Execute saves and restores.
    ''' </summary>
    Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub
#End Region

#Region "IGPFunction2 implementations"
    ''' <summary>
    ''' Internal tool name; FullName looks the function up in the factory by this same string, so
    ''' the two must change together.
    ''' </summary>
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "ComputeGreenAmptParameters"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Compute Green and Ampt Parameters"
        End Get
    End Property

    ''' <summary>
    ''' Resolves the tool's name object through AHGPFunctionFactory using the key that Name returns.
    ''' </summary>
    ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryIn As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(factoryIn.GetFunctionName("ComputeGreenAmptParameters"), IName)
        End Get
    End Property

    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' Narrows the Long help context ID to Integer; the stored value is below Integer.MaxValue, so
    ''' CInt does not overflow.
    ''' </summary>
    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return CInt(Me.m_helpContextID)
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Reports the tool as licensed unconditionally; the Spatial Analyst license is checked instead
    ''' at the start of Execute, which stops with an error message if it is missing.
    ''' </summary>
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter list in a fixed order: subwatershed features at index 0, six rasters at
    ''' 1 to 6, derived output at 7. Each input takes its defaults from the configured ApLayer with
    ''' the matching tag name.
    ''' </summary>
    ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            Try
                ' Creates the GP utilities only once and reuses them for every later read and for
                ' Validate, Execute and UpdateParameters.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                '---find progmgr within opened ArcMap---
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
                ' When no open map holds a progress manager, a new one loads ArcHydroTools.xml
                ' from the application path, and the node name it returns replaces
                ' m_configNodeName. Otherwise the project name is read from the map element.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    Me.m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    Me.m_configNodeName = m_apProgMgr.LoadXml(Me.m_ahdName)
                Else
                    Me.m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim paramsOut As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim aPLayer As ApLayer
                '--in_subwatershed_features
                Dim inSubwatershedParam As IGPParameterEdit3 = New GPParameterClass
                Dim outFeatureClass As IGPParameterEdit3 = New GPParameterClass
                Dim erMsg As String
                ' erMsg from the layer lookup is not checked; the parameter is still built from
                ' whatever ApLayer comes back.
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "Subwatershed", erMsg, True)
                ' The only required input; Execute aborts with an error if this parameter still
                ' fails validation after substitution.
                inSubwatershedParam = ApConfigGP.GetGPParameterFromApLayer("", aPLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                paramsOut.Add(inSubwatershedParam)
                '--in_dcia_raster
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "DCIAGrid", erMsg, True)
                inSubwatershedParam = ApConfigGP.GetGPParameterFromApLayer("", aPLayer, "in_dcia_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                ' The raster is optional, so its value is cleared here, and the dialog opens with
                ' it empty even when the configuration supplies a layer.
                inSubwatershedParam.Value = Nothing
                paramsOut.Add(inSubwatershedParam)
                '--in_pctimp_raster
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "PctImpGrid", erMsg, True)
                inSubwatershedParam = ApConfigGP.GetGPParameterFromApLayer("", aPLayer, "in_pctimp_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                inSubwatershedParam.Value = Nothing
                paramsOut.Add(inSubwatershedParam)
                '--in_ksat_raster
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "KSatGrid", erMsg, True)
                inSubwatershedParam = ApConfigGP.GetGPParameterFromApLayer("", aPLayer, "in_ksat_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                inSubwatershedParam.Value = Nothing
                paramsOut.Add(inSubwatershedParam)
                '--in_sst_raster
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "SStGrid", erMsg, True)
                inSubwatershedParam = ApConfigGP.GetGPParameterFromApLayer("", aPLayer, "in_sst_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                inSubwatershedParam.Value = Nothing
                paramsOut.Add(inSubwatershedParam)
                '--in_ssu_raster
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "SSuGrid", erMsg, True)
                inSubwatershedParam = ApConfigGP.GetGPParameterFromApLayer("", aPLayer, "in_ssu_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                inSubwatershedParam.Value = Nothing
                paramsOut.Add(inSubwatershedParam)
                '--in_porosity_raster
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "PorosityGrid", erMsg, True)
                inSubwatershedParam = ApConfigGP.GetGPParameterFromApLayer("", aPLayer, "in_porosity_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                inSubwatershedParam.Value = Nothing
                paramsOut.Add(inSubwatershedParam)

                '-out_featureclass'
                outFeatureClass = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                paramsOut.Add(outFeatureClass)

                Return paramsOut

            Catch ex As Exception
                ' On any failure the error is logged, and the getter falls through and returns
                ' Nothing.
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Forces a full collection and waits for finalizers whether the list was built or
                ' an exception was logged.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' On the first call, m_parameters is filled from ParameterInfo. Parameters are updated before
    ''' InternalValidate so the derived output is checked against the current input. Any exception
    ''' is logged and returned as a single error message.
    ''' </summary>
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            ' UpdateParameters runs only when the framework asks for updated values, and it
            ' replaces m_parameters with paramvalues before InternalValidate sees it.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' Messages from InternalValidate pass through UpdateMessages before being returned to
            ' the framework.
            UpdateMessages(paramvalues, envMgr, messages)
            Return messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            ' A fresh message array holding just the exception text is returned, so the caller
            ' always receives a messages object.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Checks the license, validates, and replaces each failing input with the value built from its
    ''' configured layer. After revalidating, only the subwatershed input can stop the run. The
    ''' inputs are then paired with ApLayers by tag name and resolved through the configuration
    ''' before GreenAmptParameters runs. All failures are reported through message rather than
    ''' thrown.
    ''' </summary>
    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            '------check Spatial Analyst License---------------------------------------------------------------
            Dim errMsg As String
            ' The check reports failure only through errMsg, so a non-empty string is treated as a
            ' missing Spatial Analyst license and Execute stops before touching any input.
            RasterHelper.CheckSpatialAnalystLicense(errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            ' Validates without updating values; the resulting messages are read by index below,
            ' one per parameter, in the ParameterInfo order.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bFailValidation As Boolean
            ' bFailValidation becomes True whenever the overall maximum severity is an error, and
            ' that later triggers a second validation.
            If Not messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
            Else
                bFailValidation = True
            End If

            '---find progmgr within opened ArcMap---
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                Me.m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                Me.m_configNodeName = m_apProgMgr.LoadXml(Me.m_ahdName)
            Else
                Me.m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim aPLayer As ApLayer
            Dim erMsg As String
            '--in_subwatershed_features
            Dim pMsg As IGPMessage = messages.GetMessage(0)
            If pMsg.IsError Then
                Dim inputFeatParam As IGPParameter = paramvalues.Element(0)
                ' The unpacked value is not used; the parameter is overwritten by PackGPValue
                ' below.
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(inputFeatParam)
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "Subwatershed", erMsg, True)
                Dim pValueStr As IGPValue = ApConfigGP.GPValueFromApLayer(erMsg, aPLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                Me.m_gpUtilities.PackGPValue(pValueStr, inputFeatParam)
                bFailValidation = True
            End If
            '--in_dcia_raster
            pMsg = messages.GetMessage(1)
            If pMsg.IsError Then
                Dim inputFeatParam As IGPParameter = paramvalues.Element(1)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(inputFeatParam)
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "DCIAGrid", erMsg, True)
                Dim pValueStr As IGPValue = ApConfigGP.GPValueFromApLayer(erMsg, aPLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                Me.m_gpUtilities.PackGPValue(pValueStr, inputFeatParam)
                bFailValidation = True
            End If
            '--in_pctimp_raster
            pMsg = messages.GetMessage(2)
            If pMsg.IsError Then
                Dim inputFeatParam As IGPParameter = paramvalues.Element(2)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(inputFeatParam)
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "PctImpGrid", erMsg, True)
                Dim pValueStr As IGPValue = ApConfigGP.GPValueFromApLayer(erMsg, aPLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                Me.m_gpUtilities.PackGPValue(pValueStr, inputFeatParam)
                bFailValidation = True
            End If

            pMsg = messages.GetMessage(3)
            If pMsg.IsError Then
                Dim inputFeatParam As IGPParameter = paramvalues.Element(3)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(inputFeatParam)
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "KSatGrid", erMsg, True)
                Dim pValueStr As IGPValue = ApConfigGP.GPValueFromApLayer(erMsg, aPLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                Me.m_gpUtilities.PackGPValue(pValueStr, inputFeatParam)
                bFailValidation = True
            End If

            pMsg = messages.GetMessage(4)
            If pMsg.IsError Then
                Dim inputFeatParam As IGPParameter = paramvalues.Element(4)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(inputFeatParam)
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "SStGrid", erMsg, True)
                Dim pValueStr As IGPValue = ApConfigGP.GPValueFromApLayer(erMsg, aPLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                Me.m_gpUtilities.PackGPValue(pValueStr, inputFeatParam)
                bFailValidation = True
            End If

            pMsg = messages.GetMessage(5)
            If pMsg.IsError Then
                Dim inputFeatParam As IGPParameter = paramvalues.Element(5)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(inputFeatParam)
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "SSuGrid", erMsg, True)
                Dim pValueStr As IGPValue = ApConfigGP.GPValueFromApLayer(erMsg, aPLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                Me.m_gpUtilities.PackGPValue(pValueStr, inputFeatParam)
                bFailValidation = True
            End If

            pMsg = messages.GetMessage(6)
            If pMsg.IsError Then
                Dim inputFeatParam As IGPParameter = paramvalues.Element(6)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(inputFeatParam)
                aPLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "PorosityGrid", erMsg, True)
                Dim pValueStr As IGPValue = ApConfigGP.GPValueFromApLayer(erMsg, aPLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                Me.m_gpUtilities.PackGPValue(pValueStr, inputFeatParam)
                bFailValidation = True
            End If

            ' Revalidates once, after all substitutions, so the checks below see the repacked
            ' values rather than the original errors.
            If bFailValidation = True Then
                messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            '------------------------------------------------------------------------------------------------------
            bFailValidation = False
            '--in_subwatershed_features
            pMsg = messages.GetMessage(0)
            ' Only a failure of index 0 stops execution here; the optional rasters proceed even if
            ' their messages are still errors. The message text names in_drainagearea_features
            ' although the parameter is in_subwatershed_features.
            If pMsg.IsError Then
                message.AddError(2, "in_drainagearea_features not defined properly.")
                bFailValidation = True
            End If
            If bFailValidation = True Then Return

            ' Values are unpacked by position, so these indices must match the order built in
            ' ParameterInfo.
            Dim pInFeatClass = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(0), IGPParameter))
            Dim pInDCIARaster = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(1), IGPParameter))
            Dim pInPCTIMPRaster = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(2), IGPParameter))
            Dim pInKSATRaster = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(3), IGPParameter))
            Dim pInSSTRaster = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(4), IGPParameter))
            Dim pInSSURaster = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(5), IGPParameter))
            Dim pInPORRaster = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(6), IGPParameter))


            ' Maps each ApLayer tag name to its input value; Hashtable.Add throws on a repeated
            ' key, so every tag added below must be distinct.
            Dim hsGPValues As New Collections.Hashtable()
            Dim outApLayers As New ApLayers
            Dim pApFld As ApField
            Dim pApFlds As ApFields

            ' HYDROID is marked required and the six attribute fields optional; this list differs
            ' from the template in UpdateParameters, which omits HYDROID.
            aPLayer = outApLayers.Create("Subwatershed", True)
            pApFlds = aPLayer.Fields
            pApFld = pApFlds.Create("HYDROID", ApField.ApFieldMustExist.Required)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("PCTIMP", ApField.ApFieldMustExist.Optional)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("DCIA", ApField.ApFieldMustExist.Optional)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("KSAT", ApField.ApFieldMustExist.Optional)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("SOILSTORAGE", ApField.ApFieldMustExist.Optional)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("SOILSUCTION", ApField.ApFieldMustExist.Optional)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("POROSITY", ApField.ApFieldMustExist.Optional)
            pApFlds.Add(pApFld, pApFld.TagName)
            outApLayers.Add(aPLayer, aPLayer.TagName)
            ' The subwatershed layer is paired with the input features, and each raster layer that
            ' follows is paired with its own raster value.
            hsGPValues.Add(aPLayer.TagName, pInFeatClass)

            aPLayer = outApLayers.Create("DCIAGrid", True)
            outApLayers.Add(aPLayer, aPLayer.TagName)
            hsGPValues.Add(aPLayer.TagName, pInDCIARaster)

            aPLayer = outApLayers.Create("PctImpGrid", True)
            outApLayers.Add(aPLayer, aPLayer.TagName)
            hsGPValues.Add(aPLayer.TagName, pInPCTIMPRaster)

            aPLayer = outApLayers.Create("KSatGrid", True)
            outApLayers.Add(aPLayer, aPLayer.TagName)
            hsGPValues.Add(aPLayer.TagName, pInKSATRaster)

            aPLayer = outApLayers.Create("SStGrid", True)
            outApLayers.Add(aPLayer, aPLayer.TagName)
            hsGPValues.Add(aPLayer.TagName, pInSSTRaster)

            aPLayer = outApLayers.Create("SSuGrid", True)
            outApLayers.Add(aPLayer, aPLayer.TagName)
            hsGPValues.Add(aPLayer.TagName, pInSSURaster)

            aPLayer = outApLayers.Create("PorosityGrid", True)
            outApLayers.Add(aPLayer, aPLayer.TagName)
            hsGPValues.Add(aPLayer.TagName, pInPORRaster)

            Dim outApLayersChecked As ApLayers
            ' Resolves the template layers against the configuration and the supplied values; a
            ' non-empty errMsg means the inputs could not be matched, and execution stops with
            ' that message.
            outApLayersChecked = ApConfigGP.GetApLayersByGPValueCollection(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, outApLayers, hsGPValues, errMsg)

            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            Else
                ' The current AddOutputsToMap setting is saved and turned off for the computation;
                ' the Finally block restores it even when GreenAmptParameters throws.
                Dim bAddOutput As Boolean = m_geoProcessor.AddOutputsToMap
                m_geoProcessor.AddOutputsToMap = False
                Try
                    ' Receives the resolved layers, the cancel tracker and the message sink; its
                    ' failures come back through errMsg and are reported as an error below.
                    ArcHydroOp.GreenAmptParameters(outApLayersChecked, 0, trackcancel, message, errMsg)
                Finally
                    Me.m_geoProcessor.AddOutputsToMap = bAddOutput
                End Try

                If errMsg <> "" Then
                    message.AddError(2, errMsg)
                    Return
                End If
            End If
        Catch ex As Exception
            ' Any unhandled exception is reported as an error message carrying the full exception
            ' text, including the stack trace.
            message.AddError(2, ex.ToString())
        Finally
        End Try
    End Sub
#End Region

#Region "AHComputeGreenAmptParams Members"

#Region "GP tool dialog invocation, name, context ID"

    ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)


    End Sub

    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object


    End Function

    ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property


    ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property


    Function IsLicensed1() As Boolean


    End Function


    ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property


    ReadOnly Property Name1() As String
        Get

        End Get
    End Property


    ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get

        End Get
    End Property

    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            Dim aMsg As IGPMessage = CType(Messages, IGPMessage)
            If aMsg.IsError Then Return
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the Subwatershed template with six optional fields. When input features are chosen,
    ''' it copies their schema and the template fields into the derived output at index 7, then
    ''' applies the environment's output settings. Errors are only logged, so the dialog keeps its
    ''' previous values.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            Dim inGPValue As IGPValue
            ' From here on, Validate and Execute pass this values array to InternalValidate as the
            ' parameter definitions.
            m_parameters = paramvalues

            '--output table-------
            Dim outApLayers As New ApLayers
            Dim outApLayer As ApLayer
            Dim pApFld As ApField
            Dim pApFlds As ApFields
            outApLayer = outApLayers.Create("Subwatershed", True)
            pApFlds = outApLayer.Fields
            pApFld = pApFlds.Create("PCTIMP", ApField.ApFieldMustExist.Optional)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("DCIA", ApField.ApFieldMustExist.Optional)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("KSAT", ApField.ApFieldMustExist.Optional)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("SOILSTORAGE", ApField.ApFieldMustExist.Optional)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("SOILSUCTION", ApField.ApFieldMustExist.Optional)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("POROSITY", ApField.ApFieldMustExist.Optional)
            pApFlds.Add(pApFld, pApFld.TagName)
            outApLayers.Add(outApLayer, outApLayer.TagName)

            '--in_drainagearea_features------
            Dim in_DrainageAreaFeaturesParam As IGPParameter = paramvalues.Element(0)
            inGPValue = m_gpUtilities.UnpackGPValue(in_DrainageAreaFeaturesParam)
            ' With no input features the output parameter is left untouched, so it keeps whatever
            ' schema it last received.
            If Not inGPValue.IsEmpty() Then
                Dim out_featureParam As IGPParameter = paramvalues.Element(7)
                outApLayer = outApLayers.GetApLayerByTagName("Subwatershed")
                ' Looks up the configured Subwatershed layer by the template's tag name, using the
                ' progress manager and names cached by the last ParameterInfo or Execute call.
                Dim pInApLayer As ApLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, outApLayer.TagName, "", True)
                ' The output is first given the template and configured fields, then the input
                ' table's description, then the environment's output properties. The result is
                ' packed back into the output parameter so the framework sees it.
                ApConfigGP.UpdateGPParameterWithFields(out_featureParam, outApLayer, pInApLayer)
                ApConfigGP.UpdateOutputDETableWithInput(in_DrainageAreaFeaturesParam, out_featureParam)
                Dim inpValue As IGPValue = m_gpUtilities.UnpackGPValue(in_DrainageAreaFeaturesParam)
                Dim outValue As IGPValue = m_gpUtilities.UnpackGPValue(out_featureParam)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, inpValue, outValue)
                m_gpUtilities.PackGPValue(outValue, out_featureParam)
            End If
        Catch ex As Exception
            ' Exceptions are written to the log and not surfaced as validation messages.
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

#End Region


#End Region

End Class
