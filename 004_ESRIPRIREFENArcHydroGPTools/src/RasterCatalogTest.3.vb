' Defines a geoprocessing tool, exposed to COM, that takes an input and an output raster series
' layer. ParameterInfo reads the ahdocument and ahprojectname environment values and loads the
' project configuration. It builds the two parameters from configured layers and keeps the config
' manager and node name in fields for Execute. Validate builds the parameters on its first call
' and caches them in m_parameters, and Execute revalidates against that cache, so Validate has to
' run before Execute. Execute describes both layers with StartDate and EndDate string fields,
' pairs each layer with the value the user gave, and resolves them through the project
' configuration.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices

Imports ApIDMgr = ApUniqueIDMgr.ApUniqueIDMgr
Imports ApGDB = ESRI.PRIREFEN.ArcHydroGPTools.ApGeodatabase
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ApConstants
Imports ApFramework9
Imports ESRI.PRIREFEN.ArcHydroGPTools.ApConfigGP


''' <summary>
''' ProgId and Guid identify the class to COM, ComClass supplies the class, interface and event
''' GUIDs, and ClassInterfaceType.None exposes only the implemented interfaces such as IGPFunction.
''' </summary>
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.RasterCatalogTest")> _
<Guid("26710e19-f7b2-4696-8537-d3311aeb6ca1")> _
<ComClass("26710e19-f7b2-4696-8537-d3311aeb6ca1", "7bdd3cae-db81-4c4f-a729-144c16810550", "b941b0d3-171c-4419-bbc6-ba15ced1df32")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class RasterCatalogTest : Implements IGPFunction

#Region "class member variables"
	Private m_ahdName As String
	Private m_ahProjName As String

	Private m_ApProjMgr As ApProjectManager
	Private m_apDoc As ApDocument


	''' <summary>
	''' Returned by HelpContext as the topic within the file named by HelpFile.
	''' </summary>
	Private m_helpContextID As Long = 60020002
	Private m_gpUtilities As IGPUtilities
	Private m_enumGPEnvironment As IEnumGPEnvironment
	Private m_geoProcessor As IGeoProcessor
	Private m_parameters As IArray

    Private m_AoInit As IAoInitialize
    Private m_lngAoInitStatus As Integer

	Private m_gpDisplay As IGPDisplay
	Private m_vWDisplay As IGPValue

	Private m_apProgMgr As ApProgWorkMgr
	Private m_configNodeName As String
	Private m_rsLayerName As String

#End Region

#Region "constructor"
	Public Sub New()
		MyBase.New()

        ' The geoprocessor is created here so that ParameterInfo can read environment values
        ' before any parameters exist.
        m_geoProcessor = New GeoProcessorClass

	End Sub

#End Region

#Region " IGPFunction Members"

	Public ReadOnly Property Name() As String Implements IGPFunction.Name
		Get
			Return "RasterCatalogTest"
		End Get
	End Property

	Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
		Get
			Return "RasterCatalogTest"
		End Get
	End Property

	Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
		Get
			Try
				'set up common variables
				m_gpUtilities = New GPUtilitiesClass
				m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
				m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
				' The checked name, not the raw environment value, is what LoadXml receives below.
				m_ahdName = CheckAndCreateAHD(m_ahdName) 'must have a name here.  

				'manage the config file
				m_apProgMgr = New ApProgWorkMgr
				' The returned node name is used here by GetApLayer and again in Execute by
				' GetApLayersByGPValueCollection, so both steps read the same configuration
				' section.
				m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                'set up parameters
                Dim paramvarArray As IArray

                paramvarArray = New ESRI.ArcGIS.esriSystem.Array

                Dim ipRasterSeriesLayerEdit As IGPParameterEdit
                Dim apLyr As ApLayer
                Dim rsLayerName As String
                apLyr = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RasterSeries1", rsLayerName)
                ' The input parameter is given an empty string where the output parameter below
                ' receives rsLayerName as it stands after the RasterSeries2 lookup.
                ipRasterSeriesLayerEdit = GetGPParameterFromApLayer("", apLyr, "in_rasterseries", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                       ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                ' Adding the input first and the output second fixes their positions: Execute
                ' reads element 0 as the input and element 1 as the output.
                paramvarArray.Add(ipRasterSeriesLayerEdit)

                apLyr = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RasterSeries2", rsLayerName)
                ipRasterSeriesLayerEdit = GetGPParameterFromApLayer(rsLayerName, apLyr, "out_rasterseries", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                       ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                paramvarArray.Add(ipRasterSeriesLayerEdit)

				Return paramvarArray

			Catch ex As Exception
				' On any failure the caller gets Nothing instead of an exception, and Validate
				' will then cache Nothing and try again on its next call.
				Return Nothing
			End Try
		End Get
	End Property

    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' Parameters are built once and reused, so the configuration is not reloaded on every
            ' validation pass.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            Return m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            Dim ipGPParam As IGPParameter
            Dim pGPMessages As IGPMessages
            Dim blnHasError As Boolean
            Dim strErrMsg As String
            Dim arrLayersToLoad As ApLayers
            Dim arrLayersToLink As ApLayers
            Dim pGPValue As IGPValue
            Dim pGPValue2 As IGPValue

            Dim apFields As ApFields
            Dim apField As ApField
            Dim apLyr As ApLayer

            Try
                ' Validation is repeated with updateValues False before any work, and any error
                ' messages are copied to the tool's output before leaving.
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
                ' Only Error severity stops the run; warnings let it continue.
                If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then blnHasError = True
                If blnHasError Then
                    message.AddMessages(pGPMessages)
                    Exit Sub
                End If


                'get the raster series layer, create a new field in it.
                ipGPParam = paramvalues.Element(0)
                pGPValue = m_gpUtilities.UnpackGPValue(ipGPParam)
                Dim rsLayers As New Hashtable

                arrLayersToLoad = New ApLayers
                ' The input layer is created with True and its date fields with
                ' ApFieldMustExist.No, whereas the output layer below uses False and
                ' ApFieldMustExist.Yes.
                apLyr = arrLayersToLoad.Create("RasterSeries1", True, ApLayerType.alRasterSeries, ApLayerCreation.lcLoad)
                apFields = apLyr.Fields
                apField = apFields.Create("StartDate", ApFieldMustExist.No, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                apFields.Add(apField, apField.TagName)
                apField = apFields.Create("EndDate", ApFieldMustExist.No, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                apFields.Add(apField, apField.TagName)
                arrLayersToLoad.Add(apLyr, apLyr.TagName)
                ' Keying the table by tag name pairs each layer description with the value the
                ' user supplied, which is how the lookup below matches them.
                rsLayers.Add(apLyr.TagName, pGPValue)

                ipGPParam = paramvalues.Element(1)
                pGPValue2 = m_gpUtilities.UnpackGPValue(ipGPParam)
                apLyr = arrLayersToLoad.Create("RasterSeries2", False, ApLayerType.alRasterSeries, ApLayerCreation.lcLoad)
                apFields = apLyr.Fields
                apField = apFields.Create("StartDate", ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                apFields.Add(apField, apField.TagName)
                apField = apFields.Create("EndDate", ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                apFields.Add(apField, apField.TagName)
                arrLayersToLoad.Add(apLyr, apLyr.TagName)
                ' Adding a second entry under the same tag name would throw, so the two tag names
                ' must stay distinct.
                rsLayers.Add(apLyr.TagName, pGPValue2)

                Dim rasterSeriesFC As IFeatureClass

                Dim rasterSeriesFL As IFeatureLayer
                'load all the layers, and if succeed, get the FC(s).
                arrLayersToLink = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, arrLayersToLoad, rsLayers, strErrMsg)
                ' The layer is looked up by the same tag name it was created with, and its feature
                ' class is read through the IFeatureLayer cast.
                apLyr = arrLayersToLink.GetApLayerByTagName("RasterSeries2")
                rasterSeriesFL = apLyr.pLayer
                rasterSeriesFC = rasterSeriesFL.FeatureClass



                ' An empty message means loading reported nothing to the user.
                If strErrMsg <> "" Then
                    message.AddError(2, strErrMsg)
                End If


            Catch ex As Exception
                ' The full exception text, stack trace included, is written to the tool messages.
                message.AddError(2, ex.ToString)
            End Try
        Finally
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim pName As IName
            Dim gpFunFact As IGPFunctionFactory

            ' The factory is asked for the same string that Name returns, so the two must stay in
            ' step for the tool to be found.
            gpFunFact = New AHGPFunctionFactory
            pName = gpFunFact.GetFunctionName("RasterCatalogTest")
            Return pName
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.isLicensed
        ' The tool reports itself licensed without any check.
        Return True
    End Function


    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Dim strMetadatafile As String
            Return strMetadatafile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is given, so the standard geoprocessing dialog applies.
            Return Nothing
        End Get
    End Property


#End Region


End Class
