' Runs a geoprocessing tool that reads a catchment layer, a preferential link layer and an
' optional overwrite flag, and passes them to
' ArcHydroOp.SelectUpstreamCatchmentsUsingPrefNodeLink, which works on the catchment features.
' ParameterInfo builds the parameter list and records each parameter's position in index fields.
' UpdateParameters, Validate and Execute then read values by those positions, and they use the GP
' utilities object that ParameterInfo creates, so ParameterInfo has to run first. ParameterInfo
' and Execute find the configuration manager the same way: they reuse one held by the map, or else
' load ArcHydroTools.xml from the application path. Exceptions are logged and turned into GP error
' messages instead of being thrown.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports System
Imports System.Xml
Imports System.IO
Imports ESRI.ArcGIS.ADF
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE.Utils

''' <summary>
''' Geoprocessing function whose parameter order is fixed in ParameterInfo and relied on by every
''' later call through the index fields below.
''' </summary>
Public Class AHSelectUpstreamCatchmentsUsingPrefLink
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New GeoProcessorClass
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    Private m_parameters As IArray
    ''' <summary>
    ''' File name handed back through MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "SelectUpstreamCatchmentsUsingPreferentialLink_archydro.xml"
    ''' <summary>
    ''' Help topic number handed back through HelpContext, which returns it as an Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60080306
    ''' <summary>
    ''' Full path of the configuration XML; it is set only when no manager could be taken from the
    ''' map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Project name read from the map element; it is set only when a manager was found in the map.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Starts as Nothing, so the first GetProgMgrInMap call gets no node name; later it holds the
    ''' node name that LoadXml returned.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the parameter array, set in ParameterInfo to 0 for catchment, 1 for link, 2 for
    ''' overwrite and 3 for output.
    ''' </summary>
    Private m_catchmentIndex As Integer
    Private m_linkIndex As Integer
    Private m_nodeIndex As Integer
    Private m_outputIndex As Integer

    Private m_overwriteIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' This string must stay the same as the one passed to the factory in FullName.
            Return "SelectUpstreamCatchmentsUsingPreferentialLink"
        End Get

    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Select Upstream Catchments using Preferential Link"
        End Get

    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim gpFactory As New AHGPFunctionFactory
            ' The function name is looked up through the factory by the same string that Name
            ' returns.
            Return CType(gpFactory.GetFunctionName("SelectUpstreamCatchmentsUsingPreferentialLink"), IName)
        End Get

    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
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
        ' No license check is done, so the tool always reports itself as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Returning Nothing means no custom dialog class is supplied.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim lyrMsg As String
            Try

                ' Created once and kept for Validate, UpdateParameters and Execute, which all
                ' unpack values through it.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass()
                End If
                ' Reuse the manager attached to the current map when there is one; otherwise build
                ' one from the configuration XML.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    ' LoadXml returns the configuration node name that later layer lookups need.
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim gpParameters As IArray = New ArrayClass()
                Dim pGpParam As IGPParameterEdit3 = New GPParameterClass()

                Dim pOutput As IGPParameterEdit3 = New GPParameterClass()

                'catchment features
                pGpParam = ApConfigGP.GetGPParameterFromApLayer("", ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", lyrMsg, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing), "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                ' The catchment layer named in the configuration becomes the default value of this
                ' required input.
                gpParameters.Add(pGpParam)
                ' Each index records where its parameter was just added. If the Add calls are
                ' reordered, the matching index must change with them, or values will be read from
                ' the wrong slot.
                m_catchmentIndex = 0


                'preferential link features
                pGpParam = ApConfigGP.GetGPParameterFromApLayer("", ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialLink", lyrMsg, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing), "in_preferentiallink_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                gpParameters.Add(pGpParam)
                m_linkIndex = 1


                ' Optional boolean with the OVERWRITE_YES/OVERWRITE_NO domain and a default of
                ' False; Execute reads it back as text.
                pGpParam = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("OVERWRITE_YES", "OVERWRITE_NO"), False, "overwrite_group", "Overwrite Existing GroupID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                gpParameters.Add(pGpParam)
                m_overwriteIndex = 2


                'output catchment feature
                pOutput = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_catchment", "Output Catchment FeatureClass")
                ' Derived output parameter; UpdateParameters fills its value from the catchment
                ' input.
                gpParameters.Add(pOutput)
                m_outputIndex = 3

                Return gpParameters
            Catch ex As Exception
                ' On failure the error is only logged, and the getter falls through to return
                ' Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a collection and waits for finalizers so that objects created while
                ' building the parameters are finalized before the getter returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
            Return Nothing
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try

            ' On the first validation the parameter definitions come from ParameterInfo, which
            ' also creates m_gpUtilities.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' Parameters are updated before internal validation so that the checks see the updated
            ' defaults.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If
            ' UpdateParameters replaces m_parameters with paramvalues, so after the first update,
            ' validation runs against the latest values array and not the one built in
            ' ParameterInfo.
            Dim gpMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, gpMsgs)
            Return gpMsgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Any exception becomes a single error message with code 2, so the caller still gets a
            ' messages object back.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
        Return Nothing
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        'called when user input or program updates any parameter value
        Try


            ' Keeps the current values for the next Validate call.
            m_parameters = paramvalues
            '======update catchment layer fields========
            Dim apLyrs As New ApLayers()
            ' Template for the catchment layer. GROUPID and ISTERMINAL are marked as not required,
            ' so a catchment class that lacks them still passes.
            Dim apLyr As ApLayer = apLyrs.Create("Catchment", True)
            Dim apFields As ApFields = apLyr.Fields
            Dim apFld As ApField
            apFld = apFields.Create("GROUPID", ApField.ApFieldMustExist.No)
            apFields.Add(apFld, apFld.TagName)
            apFld = apFields.Create("ISTERMINAL", ApField.ApFieldMustExist.No)
            apFields.Add(apFld, apFld.TagName)
            apLyrs.Add(apLyr, apLyr.TagName)

            Dim pGpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim gpvCatchment As IGPValue

            pGpParam = paramvalues.Element(m_catchmentIndex)
            gpvCatchment = m_gpUtilities.UnpackGPValue(pGpParam)
            ' Field properties are refreshed only once the user has chosen a catchment value.
            If gpvCatchment.IsEmpty = False Then
                'get layer
                Dim existingApLyr As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLyr.TagName, "", True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)

                'update layer field property
                ApConfigGP.UpdateGPParameterWithFields(gpvCatchment, apLyr, existingApLyr)
            End If

            'Update default output
            pGpParam = paramvalues.Element(m_catchmentIndex)
            ' The output parameter is filled from the catchment input, so the output points to the
            ' same feature class.
            Dim outputParam As IGPParameter = paramvalues.Element(m_outputIndex)
            ApConfigGP.UpdateOutputDETableWithInput(pGpParam, outputParam)

        Catch ex As Exception
            ' Errors here are logged and swallowed, so validation still continues.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try


            Dim bError As Boolean = Messages.IsError
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' main routines
    ''' </summary>
    ''' <param name="paramvalues"></param>
    ''' <param name="trackcancel"></param>
    ''' <param name="envMgr"></param>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        'the main routine
        Try

            Dim comLog As String

            '=========input from GP dialog=========
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' Same manager lookup as in ParameterInfo, repeated so that Execute has current
            ' configuration state when it runs.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim iDebug As Integer = ApConfigBasic.ProgDebugLevel

            'get layer name input by user
            Dim lyrCatchmentParam As IGPParameter = paramvalues.Element(Me.m_catchmentIndex)
            Dim pgvCatchment As IGPValue = m_gpUtilities.UnpackGPValue(lyrCatchmentParam)

            Dim lyrLinkParam As IGPParameter = paramvalues.Element(Me.m_linkIndex)
            Dim pgvLink As IGPValue = m_gpUtilities.UnpackGPValue(lyrLinkParam)

            '==========retrieve layers and setup field index==========
            Dim hstbLayerToOpen As New Hashtable
            ' Field requirements for opening: the catchment needs HYDROID, with GROUPID and
            ' ISTERMINAL optional, and the link layer needs all four of its fields.
            Dim lyrs As New ApLayers()
            'with GPValue
            Dim lyr As ApLayer = lyrs.Create("Catchment", True)
            Dim flds As ApFields = lyr.Fields
            Dim fld As ApField
            fld = flds.Create("HYDROID", ApField.ApFieldMustExist.Yes)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("GROUPID", ApField.ApFieldMustExist.No)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("ISTERMINAL", ApField.ApFieldMustExist.No)
            flds.Add(fld, fld.TagName)
            lyrs.Add(lyr, lyr.TagName)
            ' Maps each tag name to the dataset the user chose, so the opener uses those datasets
            ' rather than the configured defaults.
            hstbLayerToOpen.Add(lyr.TagName, pgvCatchment)

            lyr = lyrs.Create("PreferentialLink", True)
            flds = lyr.Fields
            ' FNID, TNID, FEATUREID1 and FEATUREID2 are all required; opening fails if any of them
            ' is missing.
            fld = flds.Create("FNID", ApField.ApFieldMustExist.Yes)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("TNID", ApField.ApFieldMustExist.Yes)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("FEATUREID1", ApField.ApFieldMustExist.Yes)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("FEATUREID2", ApField.ApFieldMustExist.Yes)
            flds.Add(fld, fld.TagName)
            lyrs.Add(lyr, lyr.TagName)
            hstbLayerToOpen.Add(lyr.TagName, pgvLink)

            'output
            Dim targetSpatRef As ISpatialReference = Nothing

            '===========Open layers============
            Dim apLyrs As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, lyrs, _
                            hstbLayerToOpen, comLog, targetSpatRef, "", False)

            'If success in opening all layers
            If comLog <> "" Then
                ' A non-empty comLog means a layer or a required field could not be opened, so the
                ' tool stops before running the operation.
                message.AddError(2, comLog)
                Exit Sub
            End If

            '====================
            'get overwrite flag
            '===================
            Dim p_overwriteParam As IGPParameter = paramvalues.Element(m_overwriteIndex)
            Dim p_overwriteGPV As IGPValue = m_gpUtilities.UnpackGPValue(p_overwriteParam)

            Dim bOverwrite As Boolean
            ' An empty value counts as no overwrite.
            If p_overwriteGPV.IsEmpty = True Then
                bOverwrite = False
            Else
                ' The match is exact and lowercase: "true" gives True, and any other text, "True"
                ' included, gives False.
                If p_overwriteGPV.GetAsText = "true" Then
                    bOverwrite = True
                Else
                    bOverwrite = False
                End If
            End If

            ' The catchment value's text identifies the target layer. comLog is empty at this
            ' point and collects any error the operation reports.
            Call ArcHydroOp.SelectUpstreamCatchmentsUsingPrefNodeLink(apLyrs, pgvCatchment.GetAsText, ApConfigBasic.ProgDebugLevel, trackcancel, message, comLog, bOverwrite)

            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                ' When a manager is attached to a map, the map view is redrawn so the results
                ' show.
                CType(ApConfigGP.ApProgMgrInMap.pMap, IActiveView).Refresh()
            End If


            '======show user the possible error========
            If comLog <> "" Then
                ' Errors the operation put in comLog are passed on as GP errors after it returns.
                message.AddError(2, comLog)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' The full exception text, stack trace included, is added as error code 2.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

End Class
