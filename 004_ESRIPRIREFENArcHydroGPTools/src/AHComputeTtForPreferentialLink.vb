' A geoprocessing tool that computes travel times for preferential link features by handing its
' inputs to ArcHydroOp.ComputeTtForPreferentialLink. ParameterInfo builds five parameters in a
' fixed order (link, hydroedge, sinkpoly and DEM inputs, then a derived output) and stores each
' position in an index field; UpdateParameters and Execute read paramvalues through those indices.
' ParameterInfo and Execute both find or create an ApProgworkMgr from the ArcHydroTools.xml
' configuration, which sets the config node and project names later passed to every ApConfigGP
' helper. Execute describes each input as an ApLayer with required or optional fields, pairs it
' with its unpacked value by tag name, resolves the pairs and then runs the computation, reporting
' failures through the messages object.
#Region "Imports"



Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Collections

#End Region

Public Class AHComputeTtForPreferentialLink
    Implements IGPFunction2

#Region "Class Member Variables"
    'class memebers to hold the geoprocessor object, ap progworkmgr, ahdName, configNodeName
    Private m_geoProcessor As Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo, which Validate reaches on its first call; UpdateParameters
    ''' and Execute use it without creating it.
    ''' </summary>
    Private m_gpUtilities As Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Holds the ParameterInfo array after the first Validate, then is replaced by the live values
    ''' each time UpdateParameters runs.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String
    ''' <summary>
    ''' Stored as Long but narrowed to Integer by HelpContext; the value set in the constructor fits
    ''' in Integer range.
    ''' </summary>
    Private m_helpContextID As Long
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a manager is found in the current map; when the configuration is loaded from
    ''' file it keeps its previous value.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap and filled from LoadXml; it is Nothing on the first lookup in a
    ''' new instance.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' The index fields default to zero until ParameterInfo assigns them, so they are only
    ''' meaningful after ParameterInfo has run.
    ''' </summary>
    Private m_sinkPolyIndex As Integer
    Private m_hydroEdgeIndex As Integer
    Private m_linkIndex As Integer

    Private m_demGridIndex As Integer
    Private m_outputIndex As Integer
#End Region

#Region "Class Constructor"
    'you need one default constructor, this is the one that get called the first time your gp function is called.
    'other overload constructors can be added if needed
    Public Sub New()
        m_geoProcessor = New Geoprocessing.GeoProcessor
        m_metaDataFile = "ComputeTtPreferentialLink_archydro.xml"
        m_helpContextID = 60060403
    End Sub
#End Region

#Region "Get Function Tool Information"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "ComputeTtPreferentialLink"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Compute Travel Time for Preferential Link"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim functionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' The factory lookup uses the same string that Name returns; the two must stay equal
            ' for the tool to resolve its own name.
            Return CType(functionFactory.GetFunctionName("ComputeTtPreferentialLink"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

        Return Nothing

    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return CType(m_helpContextID, Integer)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Nothing leaves the geoprocessing framework to use its default dialog.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New Geoprocessing.GPUtilities

                ' First tries to reuse a manager attached to the current map; only when none
                ' exists is a new one built from the configuration file under the application
                ' path.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name comes from the map element of the reused manager and scopes
                    ' the later GetApLayer lookups.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameterArray As New ESRI.ArcGIS.esriSystem.Array
                'input layer parameter: link
                Dim inputParameter As Geoprocessing.IGPParameterEdit3 = New Geoprocessing.GPParameterClass
                Dim outputParameter As Geoprocessing.IGPParameterEdit3 = New Geoprocessing.GPParameterClass
                Dim lyr As ApLayer
                Dim objectName As String
                ' Each GetApLayer call looks up the configured layer for the given tag so the
                ' parameter can be built with its default value and schema.
                lyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialLink", objectName, True)
                ' Parameter order defines the indices: each Add is followed by recording its
                ' position, so reordering these blocks means changing the matching index
                ' assignment too.
                inputParameter = ApConfigGP.GetGPParameterFromApLayer("", lyr, "in_preferentiallink_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(inputParameter)
                m_linkIndex = 0

                'input layer parameter: hydroedge
                lyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", objectName, True)
                inputParameter = ApConfigGP.GetGPParameterFromApLayer("", lyr, "in_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(inputParameter)
                m_hydroEdgeIndex = 1

                'input layer parameters: sinkpoly
                lyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoly", objectName, True)
                inputParameter = ApConfigGP.GetGPParameterFromApLayer("", lyr, "in_sinkpoly_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(inputParameter)
                m_sinkPolyIndex = 2

                'input layer parameter: dem
                lyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", objectName, True)
                inputParameter = ApConfigGP.GetGPParameterFromApLayer("", lyr, "in_terrain_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(inputParameter)
                m_demGridIndex = 3

                'output preferential link
                outputParameter = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_preferentiallink", "Output Preferential Link FeatureClass")
                parameterArray.Add(outputParameter)
                m_outputIndex = 4

                ' If any step throws, the error is logged and the property falls through to return
                ' Nothing.
                Return parameterArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Forces a collection and waits for finalizers after every call, on success as
                ' well as failure.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' Caches the parameter definitions only once; later calls reuse whatever m_parameters
            ' currently holds.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' UpdateParameters runs before InternalValidate, so validation sees the fields and
            ' output schema it has just set.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim gpMessages As Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, gpMessages)
            Return gpMessages   'return value is ignored 
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            ' On an exception a new message set carrying only this error is returned in place of
            ' the validation messages.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

            'Preferential link
            Dim lyr As ApFramework.ApLayer
            ' Template layer listing the fields the link input must carry; all three are marked as
            ' required.
            lyr = (New ApFramework.ApLayers()).Create("PreferentialLink", True)
            With lyr.Fields
                Dim fld As ApFramework.ApField
                fld = .Create("TT_CONCENTRATED", ApFramework.ApField.ApFieldMustExist.Yes)
                .Add(fld, fld.TagName)
                fld = .Create("TT_PIPE", ApFramework.ApField.ApFieldMustExist.Yes)
                .Add(fld, fld.TagName)
                fld = .Create("TT_CHANNEL", ApFramework.ApField.ApFieldMustExist.Yes)
                .Add(fld, fld.TagName)
            End With
            Dim Link As IGPParameter = paramvalues.Element(m_linkIndex)
            Dim apLyr As ApLayer
            Dim objectName As String = ""
            ' Field binding is done only once the user has chosen a link value; with an empty
            ' value the parameter is left as it is.
            If Not m_gpUtilities.UnpackGPValue(Link).IsEmpty Then
                apLyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, lyr.TagName, objectName, True)
                ApConfigGP.UpdateGPParameterWithFields(Link, lyr, apLyr) 'Link has value, update with lyr fields
            End If


            ' Reads the same link parameter again as the input whose table the derived output
            ' parameter is updated from.
            Dim input As IGPParameter = paramvalues.Element(m_linkIndex)
            Dim output As IGPParameter = paramvalues.Element(m_outputIndex)
            ApConfigGP.UpdateOutputDETableWithInput(input, output)

        Catch ex As Exception
            ' Exceptions are logged and swallowed, so validation continues with whatever parameter
            ' state was reached.
            ApConfig.Write2Log(ex.ToString())
        End Try

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' When InternalValidate has already reported an error nothing further is added; no
            ' extra checks are made otherwise.
            If Messages.IsError Then Return

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

#End Region

#Region "Execute"
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            'initialize ApProjectMgr 
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim ahDbgLevel As Integer = ApConfigBasic.ProgDebugLevel
            'get input parameters

            'dem 
            Dim param As IGPParameter = paramvalues.Element(m_demGridIndex)
            ' Each value is unpacked from its parameter through the stored index, so the indices
            ' must match the order used in ParameterInfo.
            Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(param)

            'SinkPoly
            param = paramvalues.Element(m_sinkPolyIndex)
            Dim gpValueSinkPoly As IGPValue = m_gpUtilities.UnpackGPValue(param)
            'HydroEdge
            param = paramvalues.Element(m_hydroEdgeIndex)
            Dim gpValueHydroEdge As IGPValue = m_gpUtilities.UnpackGPValue(param)

            'preferentialLink 
            param = paramvalues.Element(m_linkIndex)
            Dim gpValuePreferLink As IGPValue = m_gpUtilities.UnpackGPValue(param)

            'call ArcHydroOP 
            Dim gpValueHAsh As New Hashtable

            Dim lyrs As New ApFramework.ApLayers
            Dim lyr As ApFramework.ApLayer
            ' DEM and SinkPoly are registered with no field requirements, so only the layers
            ' themselves are resolved.
            lyr = lyrs.Create("DEM", True)
            With lyr.Fields

            End With
            lyrs.Add(lyr, lyr.TagName)
            gpValueHAsh.Add(lyr.TagName, gpValue)

            ' The link layer repeats the three required fields also declared in UpdateParameters.
            lyr = lyrs.Create("PreferentialLink", True)
            With lyr.Fields
                Dim fld As ApFramework.ApField
                fld = .Create("TT_CONCENTRATED", ApFramework.ApField.ApFieldMustExist.Yes)
                .Add(fld, fld.TagName)
                fld = .Create("TT_PIPE", ApFramework.ApField.ApFieldMustExist.Yes)
                .Add(fld, fld.TagName)
                fld = .Create("TT_CHANNEL", ApFramework.ApField.ApFieldMustExist.Yes)
                .Add(fld, fld.TagName)

            End With
            lyrs.Add(lyr, lyr.TagName)
            gpValueHAsh.Add(lyr.TagName, gpValuePreferLink)

            lyr = lyrs.Create("SinkPoly", True)
            With lyr.Fields

            End With
            lyrs.Add(lyr, lyr.TagName)
            gpValueHAsh.Add(lyr.TagName, gpValueSinkPoly)

            lyr = lyrs.Create("HydroEdge", True)
            With lyr.Fields
                Dim fld As ApFramework.ApField
                ' The first three HydroEdge fields are optional (No), while the last three must
                ' exist on the chosen layer.
                fld = .Create("HYDROEDGE_HYDRAULIC_TYPE_DESC", ApFramework.ApField.ApFieldMustExist.No)
                .Add(fld, fld.TagName)
                fld = .Create("VEL_FPS", ApFramework.ApField.ApFieldMustExist.No)
                .Add(fld, fld.TagName)
                fld = .Create("PAVED", ApFramework.ApField.ApFieldMustExist.No)
                .Add(fld, fld.TagName)
                fld = .Create("MANNINGSN", ApFramework.ApField.ApFieldMustExist.Yes)
                .Add(fld, fld.TagName)
                fld = .Create("WETPERIFT", ApFramework.ApField.ApFieldMustExist.Yes)
                .Add(fld, fld.TagName)
                fld = .Create("CSAREAFT2", ApFramework.ApField.ApFieldMustExist.Yes)
                .Add(fld, fld.TagName)
            End With
            lyrs.Add(lyr, lyr.TagName)
            gpValueHAsh.Add(lyr.TagName, gpValueHydroEdge)

            Dim outErr As String = ""
            ' Resolves every template against its value and the configuration; failure is reported
            ' through outErr, not through an exception.
            Dim apLyrs As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, lyrs, gpValueHAsh, outErr)
            'Returns Nothing if error 
            If Not outErr = "" Then
                message.AddError(2, outErr)
                Return
            End If

            ' Receives the resolved layers, the debug level and the cancel tracker; it reports
            ' failures in outErr, which is checked the same way as above.
            ArcHydroOp.ComputeTtForPreferentialLink(apLyrs, ApConfigBasic.ProgDebugLevel, trackcancel, message, outErr)
            If Not outErr = "" Then
                message.AddError(2, outErr)
                Return
            End If

        Catch ex As Exception
            ' The full exception text, stack trace included, is both logged and passed to the user
            ' as an error message.
            ApConfig.Write2Log(ex.ToString())
            message.AddError(2, ex.ToString())
        End Try
    End Sub

#End Region

End Class
