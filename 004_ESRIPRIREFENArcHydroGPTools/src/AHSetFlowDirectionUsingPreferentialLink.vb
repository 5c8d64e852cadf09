' Defines a geoprocessing tool that sets flow direction on HydroEdge features using
' PreferentialLink features, delegating the work to
' ArcHydroOp.SetFlowDirectionUsingPreferentialLink. The framework calls ParameterInfo to build
' three parameters: the hydro edge input, the preferential link input and a derived output.
' Validate refreshes them through UpdateParameters and the utilities' internal validation, and
' Execute resolves both inputs into Arc Hydro layers and runs the operation. ParameterInfo and
' Execute share state: the progwork manager, config node name and project name, plus the three
' index fields that ParameterInfo sets and the other methods use to read the parameter array.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Public Class AHSetFlowDirectionUsingPreferentialLink
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()

    ''' <summary>
    ''' Created lazily only inside ParameterInfo; Validate, UpdateParameters and Execute dereference
    ''' it with no null check, so ParameterInfo must have run on this instance first.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Validate fills this from ParameterInfo once, but UpdateParameters overwrites it with the
    ''' current values array, so later InternalValidate calls receive that array.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "SetFlowDirectionUsingPreferentialLink_archydro.xml"
    ''' <summary>
    ''' Declared Long but returned through HelpContext as Integer by implicit conversion; the value
    ''' fits in Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60080107

    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Starts as Nothing and is used as the lookup key for GetProgMgrInMap; it is set from
    ''' LoadXml's return value when no manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' These three indexes are set in ParameterInfo to match the order of its Add calls (0, 1, 2)
    ''' and are used to read the values array in UpdateParameters and Execute.
    ''' </summary>
    Private m_hydroEdgeIndex As Integer
    Private m_preferentialPathIndex As Integer
    Private m_outputIndex As Integer


    Public ReadOnly Property Name() As String _
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "SetFlowDirectionUsingPreferentialLink"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String _
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Set Flow Direction Using Preferential Link"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName _
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The returned name comes from the factory, so the string passed here must be one the
            ' factory recognises.
            Dim pFac As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory()
            Return pFac.GetFunctionName("SetFlowDirectionUsingPreferentialLink")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) _
    As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer _
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String _
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean _
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made; the tool reports itself licensed in every case.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String _
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID _
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray _
       Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' The utilities object is built only on the first call and reused afterwards.
                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
                End If

                'get progwork manger from the current map if present
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' With no manager in the current map, the config is loaded from ArcHydroTools.xml
                ' in the application path and the returned node name is kept for later lookups.
                ' Otherwise the project name is taken from the map element name.
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameters = New ESRI.ArcGIS.esriSystem.ArrayClass()

                Dim flowDirParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                Dim outParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()

                'in_hydroedge_features
                Dim ahLayerName As String
                ' Looks up the layer configured under the HydroEdge tag so the required input
                ' parameter can be built from it.
                Dim ahHydro As ApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", ahLayerName, _
                                                True, ApLayer.ApLayerType.ApDataset, esriGeometryType.esriGeometryPoint, , , Nothing)
                flowDirParam = GetGPParameterFromApLayer("", ahHydro, "in_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                        esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(flowDirParam)
                ' Must match this parameter's position in the array, because other methods read
                ' values by this index rather than by name.
                m_hydroEdgeIndex = 0


                'in_preferentiallink_features
                ahHydro = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialLink", ahLayerName, _
                                                True, ApLayer.ApLayerType.ApDataset, esriGeometryType.esriGeometryPoint, , , Nothing)
                ' Built the same way as the hydro edge parameter, from the layer configured under
                ' the PreferentialLink tag.
                flowDirParam = GetGPParameterFromApLayer("", ahHydro, "in_preferentiallink_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                        esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(flowDirParam)
                m_preferentialPathIndex = 1


                'output
                outParam = GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                ' The derived output is added last; UpdateParameters later ties it to the hydro
                ' edge input.
                parameters.Add(outParam)
                m_outputIndex = 2


                Return parameters
            Catch ex As Exception
                ' After the log write, the getter falls through and returns Nothing, so Validate
                ' leaves m_parameters empty and retries on its next call.
                Call ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Placed in Finally, so the forced collection and finalizer wait run on both the
                ' success and the failure path.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages _
       Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' Parameter definitions are built only once per instance and cached.
            If (m_parameters Is Nothing) Then
                m_parameters = ParameterInfo
            End If

            If (updateValues = True) Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' Runs framework validation of the values against m_parameters, which UpdateParameters
            ' may just have replaced with paramvalues.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, messages)

            Return messages
        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Exceptions are turned into a fresh message set holding one error, so the caller gets
            ' a failed validation instead of an exception.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try
            ' Replacing the cached definitions here means the InternalValidate call in Validate
            ' then passes this same array as both arguments.
            m_parameters = paramvalues
            Dim ahLayers As New ApLayers

            ' Builds a template describing the HydroEdge input; FLOWDIR is marked to be added if
            ' missing rather than required, so a layer without it is not rejected here.
            Dim hydroEdgeFeaturesTable As ApLayer = ahLayers.Create("HydroEdge", True)
            Dim flds As ApFields = hydroEdgeFeaturesTable.Fields
            Dim pField As ApField = flds.Create("FLOWDIR", ApField.ApFieldMustExist.ApAddIfMissing)
            flds.Add(pField, pField.TagName)
            ahLayers.Add(hydroEdgeFeaturesTable, hydroEdgeFeaturesTable.TagName)

            Dim pParam As IGPParameter = paramvalues.Element(m_hydroEdgeIndex)
            Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

            ' Field handling runs only once a hydro edge value has been chosen; an empty input
            ' skips it.
            If (Not pGPValue.IsEmpty) Then
                Dim hydroEdgeTable As ApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, hydroEdgeFeaturesTable.TagName, "", _
                                                True, ApLayer.ApLayerType.ApDataset, esriGeometryType.esriGeometryPoint, , , Nothing)
                UpdateGPParameterWithFields(pGPValue, hydroEdgeFeaturesTable, hydroEdgeTable)
            End If

            ' Update output parameters
            Dim inParam As IGPParameter = paramvalues.Element(m_hydroEdgeIndex)
            ' The derived output is set from the hydro edge input. This step runs even when the
            ' input is empty.
            Dim outParam As IGPParameter = paramvalues.Element(m_outputIndex)
            UpdateOutputDETableWithInput(inParam, outParam)

        Catch ex As Exception
            ' Failures are only logged; validation continues with whatever parameter state exists.
            Call ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                              ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                              ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try


            Dim tmp As Boolean = Messages.IsError


        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub


    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
                       Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        ' Starts as Nothing; VB's <> treats Nothing as equal to an empty string, so the checks
        ' below react only when a callee leaves a non-empty message.
        Dim errMsg As String = Nothing
        Try

            'get progwork manger from the current map if present
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debug As Integer = ApConfigBasic.ProgDebugLevel

            ' Values are read by the indexes set in ParameterInfo; if the parameter order there
            ' changes, these reads pick the wrong inputs.
            Dim hydroEdgeParam As IGPParameter = paramvalues.Element(m_hydroEdgeIndex)
            Dim pGPValueEdge As IGPValue = m_gpUtilities.UnpackGPValue(hydroEdgeParam)

            Dim preferentialPathParam As IGPParameter = paramvalues.Element(m_preferentialPathIndex)
            Dim pGPValuePreferential As IGPValue = m_gpUtilities.UnpackGPValue(preferentialPathParam)

            ' Maps each template tag to its chosen GP value so GetApLayersByGPValueCollection can
            ' pair templates with datasets. Hashtable.Add throws on a duplicate key, and the two
            ' tags used here differ.
            Dim pGPValueTableNames As New Hashtable
            Dim ahLayers As New ApLayers

            Dim hydroEdgeTable As ApLayer = ahLayers.Create("HydroEdge", True)
            Dim flds As ApFields = hydroEdgeTable.Fields
            ' HYDROID is required to exist on the hydro edge layer, while FLOWDIR is added if it
            ' is missing.
            Dim pField As ApField = flds.Create("HYDROID", ApField.ApFieldMustExist.ApMustExist)
            flds.Add(pField, pField.TagName)
            pField = flds.Create("FLOWDIR", ApField.ApFieldMustExist.ApAddIfMissing)
            flds.Add(pField, pField.TagName)
            ahLayers.Add(hydroEdgeTable, hydroEdgeTable.TagName)
            pGPValueTableNames.Add(hydroEdgeTable.TagName, pGPValueEdge)

            ' The preferential link template declares no fields, so no field requirements are
            ' placed on that input.
            Dim preferentialTable As ApLayer = ahLayers.Create("PreferentialLink", True)
            ahLayers.Add(preferentialTable, preferentialTable.TagName)
            pGPValueTableNames.Add(preferentialTable.TagName, pGPValuePreferential)

            Dim ahLayersWithData As ApLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, ahLayers, _
                                                                              pGPValueTableNames, errMsg, Nothing, "", False)
            ' If the layers could not be resolved, the error is reported and the operation is not
            ' run.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            ' Hands over the resolved layers with the debug level, the cancel tracker and the
            ' message set; errors come back through errMsg.
            Call ArcHydroOp.SetFlowDirectionUsingPreferentialLink(ahLayersWithData, False, ApConfigBasic.ProgDebugLevel, trackcancel, message, errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
            End If
        Catch ex As Exception
            ' Unlike Validate, which reports ex.Message, the full exception text, including the
            ' stack trace, is added to the tool messages.
            Call ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        End Try

    End Sub

End Class
