' Defines a geoprocessing tool with five parameters: a global watershed layer, a CU polygon layer,
' a data folder, a multi-value list of field names, and a derived output feature class.
' ParameterInfo gets a program manager either from the open map or by loading ArcHydroTools.xml
' from the application path. It stores the config node name and project name in fields that
' Validate reuses for its default lookups. Validate builds the parameter definitions on its first
' call and runs internal validation. Where the first or second input is in error, it substitutes
' the configured default layer and revalidates. It then copies output properties from the first
' input onto the fifth parameter.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ApFramework9
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst


<ComClass(AHComputeGlobalParams.ClassId, AHComputeGlobalParams.InterfaceId, AHComputeGlobalParams.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHComputeParams")> _
Public Class AHComputeGlobalParams
    Implements IGPFunction

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs give the class its COM identity through the ComClass attribute, so
    ''' changing any of them registers the tool as a different COM class.
    ''' </summary>
    Public Const ClassId As String = "ecb5d0cd-2b1a-4d78-aae6-cf582523624f"
    Public Const InterfaceId As String = "772eadde-eda3-4071-97af-3583e44e88a9"
    Public Const EventsId As String = "1de09a35-5d01-4428-afff-e9ef16f9ad98"
#End Region

#Region "class variables"
    ''' <summary>
    ''' Filled by Validate from ParameterInfo on its first call and reused afterwards, so the
    ''' parameter definitions are built once per instance.
    ''' </summary>
    Private m_parameters As IArray 'Geoprocessing parameters (IGPParameter3)
    Private m_gpUtilities As GPUtilities 'GeoProcessing Utilities
    Private m_metaDataFile As String = "ComputeGlobalParameters_archydro.xml" 'Metadata file name
    ''' <summary>
    ''' HelpContext returns this value as an Integer, and the value fits in that range.
    ''' </summary>
    Private m_helpContextID As Long = 60020004 'help file content id
    Private m_geoProcessor As Geoprocessor 'Geoprocessor
    Private m_msg As Integer 'Geoprocessor messages counter
    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Node name passed to every config lookup in this class; when the map yields no program
    ''' manager it is set from the result of LoadXml.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String 'Watershed Delineation Params file name
    ''' <summary>
    ''' Set only when the program manager comes from the map; otherwise it stays Nothing and is
    ''' passed that way to GetApLayer.
    ''' </summary>
    Private m_ahProjName As String
#End Region

    ''' <summary>
    ''' Only the geoprocessor is created here; the GP utilities object is created in ParameterInfo.
    ''' </summary>
    Sub New()
        'initialize gp utility
        m_geoProcessor = New Geoprocessor

    End Sub

#Region "IGPFunction Members"
    ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            'name of tool
            Return "ComputeGlobalParameters"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            'name that will apear in the ArcGIS dialog
            Return "Compute Global Parameters"
        End Get
    End Property

    ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo

        Get
            Try
                ' Created on first use here, and Validate relies on this because it reads
                ' ParameterInfo before calling m_gpUtilities.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities

                'Get the project from the ArcMap
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' Fallback when the map gives no program manager: load the tools config file from
                ' the application folder and take its node name, leaving the project name unset.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The map's element name serves as the project name for the layer lookups
                    ' below.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'Create a new array
                Dim [paramArray] As ESRI.ArcGIS.esriSystem.IArray
                [paramArray] = New ESRI.ArcGIS.esriSystem.Array

                'first parameter
                Dim layName As String
                Dim apLayerObj As ApFramework9.ApLayer
                Dim gpParameter As IGPParameterEdit
                ' The order of entries added to the array matters, because Validate reaches
                ' parameters by index: 0 for this layer, 1 for the CU polygon layer, 4 for the
                ' output.
                apLayerObj = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", layName, True)
                gpParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayerObj, "in_globalwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(gpParameter)

                'second parameter
                apLayerObj = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CUPolygon", layName, True)
                gpParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayerObj, "in_cupolygon_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(gpParameter)

                'third parameter
                Dim dataFolder As String
                ' The default folder is the DataPath entry of the GlobalPointDelineation function
                ' in the config.
                dataFolder = m_apProgMgr.GetFunctionParam(m_configNodeName, "GlobalPointDelineation", "DataPath")
                gpParameter = ApConfigGPNoAHD.GetGPParameterFolder(dataFolder, "global_datapath", "Global Data Path", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(gpParameter)

                'fourth parameter
                Dim inParameterValueTable As IGPParameterEdit
                inParameterValueTable = New ESRI.ArcGIS.Geoprocessing.GPParameter

                Dim gpStringType As IGPDataType
                gpStringType = New GPStringType


                Dim gpMultiValue As IGPMultiValue
                ' An empty multi-value of strings serves as the parameter's starting value.
                gpMultiValue = New GPMultiValue
                gpMultiValue.MemberDataType = gpStringType

                'create a coded values domain for the field attributes
                Dim codedValues As IGPCodedValueDomain
                codedValues = New GPCodedValueDomain

                'get the parameters info from config file
                Dim aPFieldsNode As MSXML2.IXMLDOMNode
                ' Field names come from the ApFields node under WshParams; if the node or its
                ' fields are missing, the domain stays empty and offers no choices.
                aPFieldsNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "WshParams", "ApFields")
                Dim fields As ApFields
                If Not aPFieldsNode Is Nothing Then fields = m_apProgMgr.GetApFields(aPFieldsNode)
                If Not fields Is Nothing Then
                    For Each afield As ApFramework9.ApField In fields
                        ' Each field name is used as both the code and the displayed value.
                        codedValues.AddStringCode(afield.name, afield.name)
                    Next
                End If

                Dim gpMultiValueType As IGPMultiValueType
                gpMultiValueType = New GPMultiValueType
                gpMultiValueType.MemberDataType = gpStringType

                inParameterValueTable.Name = "input_parameters"
                inParameterValueTable.DisplayName = "Input Parameters"
                inParameterValueTable.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                inParameterValueTable.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                inParameterValueTable.Domain = codedValues
                inParameterValueTable.DataType = gpMultiValueType
                inParameterValueTable.Value = gpMultiValue

                Dim vtUID As UID = New UID
                ' This fixed class id picks the control the dialog uses for this parameter.
                vtUID.Value = "{38C34610-C7F7-11D5-A693-0008C711C8C1}"
                inParameterValueTable.ControlCLSID = vtUID
                [paramArray].Add(inParameterValueTable)

                'fifth output parameter
                gpParameter = ApConfigGPNoAHD.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                [paramArray].Add(gpParameter)

                Return [paramArray]
            Catch ex As Exception
                ' Any failure returns Nothing rather than a partly built array.
                Return Nothing
            Finally
                ' Runs on success and failure alike, forcing collection and finalizers so objects
                ' created above are released before returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            Dim messages As IGPMessages
            ' The messages line up with the parameters by index, so message 0 belongs to the
            ' global watershed layer and message 1 to the CU polygon layer.
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Dim msg As IGPMessage
            Dim paramGpValue As IGPValue
            Dim updated As Boolean
            msg = messages.GetMessage(0)
            ' An invalid first input is replaced with the configured GlobalWatershed default layer
            ' and marked as updated.
            If msg.IsError Then
                Dim outFC As IGPParameter
                outFC = paramvalues.Element(0)
                paramGpValue = m_gpUtilities.UnpackGPValue(outFC)
                Dim apLayerObj As ApFramework9.ApLayer
                Dim defaultFCName As String
                Dim defaultValue As IGPValue
                apLayerObj = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", defaultFCName, True)
                defaultValue = ApConfigGPNoAHD.GPValueFromApLayer(defaultFCName, apLayerObj, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(defaultValue, outFC)
                updated = True
            End If
            ' Revalidate so that message 1 and MaxSeverity reflect the substituted value.
            If updated Then
                messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            msg = messages.GetMessage(1)
            ' The same default substitution for the second input, using the CUPolygon layer.
            If msg.IsError Then
                Dim outFC As IGPParameter
                outFC = paramvalues.Element(1)
                paramGpValue = m_gpUtilities.UnpackGPValue(outFC)
                Dim apLayerObj As ApFramework9.ApLayer
                Dim defaultFCName As String
                Dim defaultValue As IGPValue
                apLayerObj = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CUPolygon", defaultFCName, True)
                defaultValue = ApConfigGPNoAHD.GPValueFromApLayer(defaultFCName, apLayerObj, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(defaultValue, outFC)
                updated = True
            End If

            ' The flag stays True from the first substitution, so this revalidation also runs when
            ' only the first input was replaced.
            If updated Then
                messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If


            ' Only when no error remains are output properties copied from the first input onto
            ' the fifth parameter.
            If messages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim outFC As IGPParameter
                Dim gpValue As IGPValue
                outFC = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(outFC)
                ' An empty first input leaves the output parameter untouched.
                If Not gpValue.IsEmpty Then
                    Dim pCopyFC As IGPParameter
                    Dim copyGPValue As IGPValue
                    pCopyFC = paramvalues.Element(4)
                    copyGPValue = m_gpUtilities.UnpackGPValue(pCopyFC)
                    ApConfigGPNoAHD.UpdateOutputProperties(envMgr, gpValue, copyGPValue)
                    m_gpUtilities.PackGPValue(copyGPValue, pCopyFC)
                End If
            End If
            Return messages
        Catch ex As Exception
            ' Any exception is returned to the tool as an error message.
            Dim errMessages As IGPMessages = New GPMessages
            ' Exceptions are not rethrown; the message goes back as error code 1 so the dialog
            ' shows it.
            errMessages.AddError(1, ex.Message)
            Return errMessages
        End Try
    End Function

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName

        Get
            ' A new factory instance is created on each call and looks up the name through this
            ' tool's Name.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory 'reference to the factory that created the tool
            Return CType(factory.GetFunctionName(Me.Name), IName) 'get the tool name from the tool factory
        End Get

    End Property

    Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer

        ' No custom renderer is supplied for any parameter.
        Return Nothing

    End Function

    ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Always True, so the tool is never blocked by a license check.
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            'name of the metadata file
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing means no custom dialog class is supplied.
            Return Nothing
        End Get
    End Property

#End Region

End Class
