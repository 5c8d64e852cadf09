' Exposes an Arc Hydro "flip preferential path" operation as an ArcGIS geoprocessing tool, linking
' the tool framework to the Arc Hydro layer configuration. ParameterInfo builds three parameters
' in a fixed order (preferential link input, hydro edge input, derived output) and records each
' position in an index field. Validate, UpdateParameters and Execute read parameter values only
' through those index fields. Execute describes the fields each layer needs, resolves the chosen
' inputs into ApLayers and passes them to ArcHydroOp.FlipPreferentialPath. The program manager,
' configuration node name and project name are fields shared across calls, and ParameterInfo and
' Execute both refresh them from the current map or from the configuration XML.
Imports System
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.WshpTools
Public Class AHFlipPreferentialPath
    Implements IGPFunction2


    '   local variables
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo only; Validate, UpdateParameters and Execute call it without
    ''' creating it, so ParameterInfo must have run on this instance first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Starts as the parameter definitions from ParameterInfo, but UpdateParameters overwrites it
    ''' with the current values; Validate passes whichever it holds to InternalValidate as the
    ''' definitions.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "FlipPreferentialPath_archydro.xml"
    ''' <summary>
    ''' Kept as Long but narrowed with CInt in HelpContext, which the value fits.
    ''' </summary>
    Private m_helpContextID As Long = 60080109
    ''' <summary>
    ''' Full path of the configuration XML, set only when no program manager is attached to the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name, set only when a program manager is found in the map; otherwise it keeps
    ''' its earlier value.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Returned by LoadXml and fed back into every later GetProgMgrInMap and GetApLayer lookup.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' The three index fields are set to 1, 0 and 2 in ParameterInfo, in the order the parameters
    ''' are added; before ParameterInfo runs, all three are 0.
    ''' </summary>
    Private m_hydroEdgeIndex As Integer
    Private m_preferentialPathIndex As Integer
    Private m_outputIndex As Integer


    ''' <summary>
    ''' FullName passes the same string to the factory, so the two must stay identical.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "FlipPreferentialPath"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Flip Preferential Path"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim fact As IGPFunctionFactory = New AHGPFunctionFactory
            Return DirectCast(fact.GetFunctionName("FlipPreferentialPath"), IName)
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is offered for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports the tool as licensed.
    ''' </summary>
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
            ' Nothing means the framework uses its default tool dialog.
            DialogCLSID = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds a new parameter array on each call. If any step throws, the error is logged and the
    ''' property returns Nothing, because ParameterInfo is never assigned.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim lConfigNodeName As String
            Try
                '   Get the utilities object
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' set up the program workflow manm
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                '   Calculate index as they are added
                Dim lParameters As IArray = New ArrayClass

                'preferential path feature
                '   Create a parameter 
                Dim pInParam1 As IGPParameterEdit3 = New GPParameter
                Dim pOutParam1 As IGPParameterEdit3 = New GPParameter

                ' Looks up the "PreferentialLink" layer definition in the configuration so the
                ' first parameter can be prefilled from it.
                Dim pApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                                    "PreferentialLink", lConfigNodeName, _
                                                                    True, _
                                                                    ApLayer.ApLayerType.ApFeatureLayer, _
                                                                    esriGeometryType.esriGeometryPoint)
                pInParam1 = ApConfigGP.GetGPParameterFromApLayer("", _
                                                                  pApLayer, _
                                                                  "in_preferentiallink_features", _
                                                                  esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                  esriGPParameterType.esriGPParameterTypeRequired, _
                                                                  0)
                lParameters.Add(pInParam1)
                ' Set right after Add because the Add order fixes the position. Reordering the Add
                ' calls without updating these indices would make every later lookup read the
                ' wrong parameter.
                m_preferentialPathIndex = 0

                'hydro edge feature
                '   Create a parameter 
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                                    "HydroEdge", lConfigNodeName, _
                                                                    True, _
                                                                    ApLayer.ApLayerType.ApFeatureLayer, _
                                                                    esriGeometryType.esriGeometryPoint)
                pInParam1 = ApConfigGP.GetGPParameterFromApLayer("", _
                                                                  pApLayer, _
                                                                  "in_hydroedge_features", _
                                                                  esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                  esriGPParameterType.esriGPParameterTypeRequired, _
                                                                  0)
                lParameters.Add(pInParam1)
                ' Second parameter added, so position 1.
                m_hydroEdgeIndex = 1

                ' Output link feature class
                pOutParam1 = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                lParameters.Add(pOutParam1)
                ' Third parameter added, so position 2.
                m_outputIndex = 2

                '   Return the Array we just filled.
                ParameterInfo = lParameters

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False)
            Finally
                ' Runs on success and on failure, forcing collection of unreferenced objects and
                ' waiting for their finalizers before the property returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Any exception is logged, and the function then returns it as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                             ByVal updateValues As Boolean, _
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                             As ESRI.ArcGIS.Geodatabase.IGPMessages _
                             Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' Validation order is: fetch the definitions if needed, optionally update the parameters,
        ' run InternalValidate, then let UpdateMessages adjust the result.
        Try
            '   Set the global variables to the parameter info
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            '   if needed, update the parameters
            If updateValues = True Then Me.UpdateParameters(paramvalues, envMgr)

            '   Validate the parameter information 
            Dim pMsgs As IGPMessages = _
                    m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            '   if needed, update the messages
            Me.UpdateMessages(paramvalues, envMgr, pMsgs)

            '   Send the messages back
            Validate = pMsgs

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False)
            Dim errMessages As IGPMessages = New GPMessages
            ' Any failure is returned as a single error message (code 2) with the full exception
            ' text, so the framework sees an error instead of an exception.
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the preferential link field list and keeps the output's schema in step with the
    ''' hydro edge input. Errors are logged and swallowed, so a failure leaves the parameters as
    ''' they were.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        '   after the user selects parameters this routine will be triggered
        '   and can be used to populate initial values or completion list.
        Try
            '   make the paramvalues available to all routines in this class
            '   Otherwise this is unavailable during GetComplete, GetToolTip, GetCompletionList
            m_parameters = paramvalues

            ' Local layer description listing the fields this tool wants on the preferential link
            ' layer. Here ISFLIPPED is optional, so its absence does not fail the update.
            Dim lLayers As New ApLayers

            'create Preferential Link layer with isFlipped
            Dim pNewApLayer As ApLayer = lLayers.Create("PreferentialLink", True)
            Dim pApFields As ApFields = pNewApLayer.Fields
            Dim pApFld As ApField = pApFields.Create("ISFLIPPED", ApField.ApFieldMustExist.apFieldOptional)
            pApFields.Add(pApFld, pApFld.TagName)
            lLayers.Add(pNewApLayer, pNewApLayer.TagName)

            'update output params
            Dim pInParam As IGPParameter = paramvalues.Element(m_preferentialPathIndex)
            Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pInParam)
            ' Skipped while no preferential link input has been chosen, so an empty parameter is
            ' not touched.
            If Not pGPValue.IsEmpty Then
                '   No need to release pApLayer as it is not a com object
                Dim pApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                            pNewApLayer.TagName, "", _
                                            True, _
                                            ApLayer.ApLayerType.ApFeatureLayer, _
                                            esriGeometryType.esriGeometryPoint)
                'get Gpparam for piplink  and update it with new fields
                ApConfigGP.UpdateGPParameterWithFields(pGPValue, pNewApLayer, pApLayer)
            End If
            ' Index variables select the parameters by position. With a hydro edge value at
            ' position 1 and the output at position 2, the output derives its table from the hydro
            ' edge input.
            pInParam = paramvalues.Element(m_hydroEdgeIndex)
            Dim pOutParam As IGPParameter = paramvalues.Element(m_outputIndex)
            ApConfigGP.UpdateOutputDETableWithInput(pInParam, pOutParam)

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after InternalValidate in Validate. Any change made to Messages here is what Validate
    ''' returns to the framework.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                              ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                              ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        '   Called after returning from the internal validate routine.
        '   You can examine any messages and add or change them here
        '   before returning.

        Try
            '   NOTE: to access any errors or warnings use
            '   Messages.GetMessage(index) , Messages.MessageCount, etc..
            If Messages.IsError = True Then
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False)
        End Try
    End Sub

    ''' <summary>
    ''' Redoes the program manager setup, describes the required fields, resolves the chosen inputs
    ''' into layers and runs the flip. Every failure is reported through message instead of being
    ''' thrown.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
                       Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Try
            ' set up the program workflow manm
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim lDebuglevel As Integer = ApConfigBasic.ProgDebugLevel

            'get hydro ID param
            Dim pInParam As IGPParameter = paramvalues.Element(m_hydroEdgeIndex)
            Dim pHydroIDCode As IGPValue = m_gpUtilities.UnpackGPValue(pInParam)
            'get out Link param
            Dim pOutParam As IGPParameter = paramvalues.Element(m_preferentialPathIndex)
            ' Unpacks the preferential link value. Its text form is later passed to
            ' FlipPreferentialPath, and it is also stored against the PreferentialLink tag.
            Dim pOutPreferentialPath As IGPValue = m_gpUtilities.UnpackGPValue(pOutParam)

            'define inputLayerTableNameFieldsDict
            Dim pLayerFieldsDict As New Hashtable
            Dim pLayers As New ApLayers


            'make a ApLayers container
            '1. hydro edge features
            Dim pApLayer As ApLayer = pLayers.Create("HydroEdge", True)
            Dim pNewApFields As ApFields = pApLayer.Fields
            Dim pNewApFld As ApField = pNewApFields.Create("HYDROID", ApField.ApFieldMustExist.apFieldMustExist)
            pNewApFields.Add(pNewApFld, pNewApFld.TagName)
            pNewApFld = pNewApFields.Create("FLOWDIR", ApField.ApFieldMustExist.apFieldMustExist)
            pNewApFields.Add(pNewApFld, pNewApFld.TagName)
            pNewApFld = pNewApFields.Create("ISPREFERRED", ApField.ApFieldMustExist.apFieldMustExist)
            pNewApFields.Add(pNewApFld, pNewApFld.TagName)
            pLayers.Add(pApLayer, pApLayer.TagName)
            pLayerFieldsDict.Add(pApLayer.TagName, pHydroIDCode)
            '   2. preferential path Features

            pApLayer = pLayers.Create("PreferentialLink", True)
            pNewApFields = pApLayer.Fields
            pNewApFld = pNewApFields.Create("HYDROID", ApField.ApFieldMustExist.apFieldMustExist)
            pNewApFields.Add(pNewApFld, pNewApFld.TagName)
            pNewApFld = pNewApFields.Create("FNID", ApField.ApFieldMustExist.apFieldMustExist)
            pNewApFields.Add(pNewApFld, pNewApFld.TagName)
            pNewApFld = pNewApFields.Create("TNID", ApField.ApFieldMustExist.apFieldMustExist)
            pNewApFields.Add(pNewApFld, pNewApFld.TagName)
            pNewApFld = pNewApFields.Create("FEATUREID1", ApField.ApFieldMustExist.apFieldMustExist)
            pNewApFields.Add(pNewApFld, pNewApFld.TagName)
            pNewApFld = pNewApFields.Create("FEATUREID2", ApField.ApFieldMustExist.apFieldMustExist)
            pNewApFields.Add(pNewApFld, pNewApFld.TagName)
            pNewApFld = pNewApFields.Create("ISFLIPPED", ApField.ApFieldMustExist.apFieldOptional)
            pNewApFields.Add(pNewApFld, pNewApFld.TagName)
            pLayers.Add(pApLayer, pApLayer.TagName)
            pLayerFieldsDict.Add(pApLayer.TagName, pOutPreferentialPath)

            'createApLayersByGPValueCollection
            Dim pSpatialRef As ISpatialReference = Nothing
            Dim lProjectFileName As String
            ' Resolves every tag in pLayers to a real layer using the GP values in
            ' pLayerFieldsDict. It can also return a project file name through lProjectFileName.
            Dim pApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection _
                    (m_apProgMgr, m_configNodeName, m_ahProjName, _
                    pLayers, pLayerFieldsDict, lProjectFileName, pSpatialRef, "", False)
            ' A non-empty name is reported as an error, and the sub exits before
            ' FlipPreferentialPath is called, so no data is changed.
            If lProjectFileName <> "" Then ' we are using a pre-existing project file
                message.AddError(2, lProjectFileName)
                Exit Sub
            End If
            '
            '   Call the main execute routine.
            '
            ArcHydroOp.FlipPreferentialPath(pApLayers, pOutPreferentialPath.GetAsText, ApConfigBasic.ProgDebugLevel, _
                                            trackcancel, _
                                            message, lProjectFileName)

            'refresh the map
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then CType(ApConfigGP.ApProgMgrInMap.pMap, IActiveView).Refresh()
            ' Any project file name set during the run is reported as an error after the operation
            ' returns.
            If lProjectFileName <> "" Then message.AddError(2, lProjectFileName)

        Catch ex As Exception
            ' Exceptions are logged and also added as an error message (code 2), so the tool
            ' reports failure through the framework.
            ApConfig.Write2Log(ex.ToString, False)
            message.AddError(2, ex.ToString)
        End Try
    End Sub

End Class
