' Exposes a COM-registered geoprocessing tool that passes a soil and land-use polygon layer, two
' lookup tables and an optional DEM to ApHydro.ArcHydroOp.GreenAmptRasters, which produces up to
' six rasters tagged DCIAGrid, PctImpGrid, KSatGrid, SStGrid, SSuGrid and PorosityGrid.
' ParameterInfo builds a ten-parameter list from the Arc Hydro document and project named by the
' ahdocument and ahprojectname environment values. Validate checks the user's values against that
' list and refills broken inputs from the document. Execute reloads the document, repeats that
' check, ties each value to a tag name and runs the operation. The positions 0–9 fixed in
' ParameterInfo are read by index in Validate and Execute, so the three must stay in step. The
' document name, project name, config node and ApProgWorkMgr live in fields that are shared across
' these calls.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ApHydro = ESRI.PRIREFEN.ApHydro

''' <summary>
''' The three ComClass GUIDs are the class, interface and event identifiers, and together with the
''' ProgId they identify this tool to COM; changing any of them makes it a different registered
''' class.
''' </summary>
<ComClass("ecf4ce3f-1475-46ee-a29e-53a431e13846", "6655d266-33d9-4fc8-b172-8c43ba96db04", "59488713-f0fa-4711-8ac5-c771a925f2a3"), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHGreenAmptParamRasters")> _
Public Class AHGreenAmptParamRasters
    Implements IGPFunction
    ''' <summary>
    ''' Internal tool name returned by Name and passed to the function factory in FullName, so it is
    ''' the key used to look this tool up.
    ''' </summary>
    Private Const m_name As String = "CreateGreenAmptParamRasters"
    Private Const m_displayName As String = "Create Green and Ampt Parameter Rasters"
    ''' <summary>
    ''' File name handed back by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "CreateGreenAmptParamRasters_archydro.xml"
    ''' <summary>
    ''' Help topic id returned by HelpContext, read within the Arc_Hydro_toc.chm file that HelpFile
    ''' names.
    ''' </summary>
    Private m_helpContextID As Long = 60060003

    ''' <summary>
    ''' Used in the shown code only to read the ahdocument and ahprojectname environment values, in
    ''' ParameterInfo and in Execute.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor
    ''' <summary>
    ''' Created in ParameterInfo and then used by Validate and Execute for validating, packing and
    ''' unpacking values; it stays Nothing until ParameterInfo has run at least once.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities

    ''' <summary>
    ''' Loaded from the Arc Hydro document by ParameterInfo and again by Execute; Execute releases
    ''' it in its Finally block and sets it to Nothing, which makes the next Validate call rebuild
    ''' the parameter list.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Node name returned by LoadXML; every GetApLayer lookup and the final SaveNode2File call use
    ''' it to address this project's configuration.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Parameter definitions cached by Validate from ParameterInfo and passed to each
    ''' InternalValidate call in both Validate and Execute.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Holds the document name after CheckAndCreateAHD has processed the environment value, not the
    ''' raw value itself.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String

    ''' <summary>
    ''' Only the geoprocessor is built here; the utilities object and the manager are not created
    ''' until ParameterInfo runs.
    ''' </summary>
    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
    End Sub

#Region "IGPFunction Members"

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get

            Return m_name
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return m_displayName
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            ' The name is requested from the factory by m_name, so renaming that constant changes
            ' which entry is asked for.
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory
            Return factoryName.GetFunctionName(m_name)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer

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

    ''' <summary>
    ''' No licence check is made here; the tool always reports itself as available.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the ten parameters in a fixed order: 0–2 are required inputs, 3–8 are optional output
    ''' rasters and 9 is the optional DEM input. Validate and Execute address parameters by these
    ''' positions, so inserting or reordering one means changing the indices there too.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            ' Any failure while reading the document or building a parameter makes the property
            ' return Nothing instead of raising.
            Try
                'init parameter info properties
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

                'these should be obtained from arc hydro tools object
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                ' The raw environment value is replaced by whatever CheckAndCreateAHD returns, and
                ' that name is the one LoadXML reads and Execute later saves to.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                ' Each call builds a fresh manager and config node, replacing whichever ones an
                ' earlier call had stored in the fields.
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_configNodeName = m_apProgMgr.LoadXML(m_ahdName)

                'construct input parameters
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim inputParam As IGPParameterEdit
                Dim apLayer As ApFramework9.ApLayer

                'input
                Dim tagName As String
                ' GetApLayer finds the layer configured under the tag SoilLUPoly for this project
                ' and also fills tagName; inputs pass an empty string as the tag to
                ' GetGPParameterFromApLayer, while the outputs below pass the tagName just
                ' returned.
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "SoilLUPoly", tagName)
                inputParam = ApConfigGP.GetGPParameterFromApLayer("", _
                                    apLayer, "in_soil_landuse_features", _
                                    ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                    ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)

                ' Index 0. Validate and Execute read the polygon layer from this position, and
                ' Validate copies properties from it onto every output.
                [paramArray].Add(inputParam)

                'input
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "SoilLookup", tagName)
                inputParam = ApConfigGP.GetGPParameterFromApLayer("", _
                                       apLayer, "in_soil_lookup_table", _
                                       ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                       ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)

                ' Index 1, the soil lookup table.
                [paramArray].Add(inputParam)


                'input
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "LandUseLookup", tagName)
                inputParam = ApConfigGP.GetGPParameterFromApLayer("", _
                                       apLayer, "in_landuse_lookup_table", _
                                       ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                       ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)

                ' Index 2, the land-use lookup table.
                [paramArray].Add(inputParam)


                'output
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "DCIAGrid", tagName)
                Dim outputParam As IGPParameterEdit

                ' Index 3. Unlike the inputs, outputs are optional and receive the tag name that
                ' GetApLayer produced for DCIAGrid.
                outputParam = ApConfigGP.GetGPParameterFromApLayer(tagName, apLayer, "out_dcia_raster", _
                                   ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                   ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(outputParam)

                'output
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "PctImpGrid", tagName)
                Dim outputParam2 As IGPParameterEdit

                outputParam2 = ApConfigGP.GetGPParameterFromApLayer(tagName, apLayer, "out_pctimp_raster", _
                                   ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                   ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                ' Index 4, tagged PctImpGrid.
                [paramArray].Add(outputParam2)

                'output
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "KSatGrid", tagName)
                Dim outputParam3 As IGPParameterEdit

                outputParam3 = ApConfigGP.GetGPParameterFromApLayer(tagName, apLayer, "out_ksat_raster", _
                                   ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                   ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                ' Index 5, tagged KSatGrid.
                [paramArray].Add(outputParam3)

                'output
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "SStGrid", tagName)
                Dim outputParam4 As IGPParameterEdit

                outputParam4 = ApConfigGP.GetGPParameterFromApLayer(tagName, apLayer, "out_sst_raster", _
                                   ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                   ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                ' Index 6, tagged SStGrid.
                [paramArray].Add(outputParam4)


                'output
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "SSuGrid", tagName)
                Dim outputParam5 As IGPParameterEdit

                outputParam5 = ApConfigGP.GetGPParameterFromApLayer(tagName, apLayer, "out_ssu_raster", _
                                   ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                   ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                ' Index 7, tagged SSuGrid.
                [paramArray].Add(outputParam5)

                'output
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "PorosityGrid", tagName)
                Dim outputParam6 As IGPParameterEdit

                outputParam6 = ApConfigGP.GetGPParameterFromApLayer(tagName, apLayer, "out_porosity_raster", _
                                   ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                   ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                ' Index 8, tagged PorosityGrid.
                [paramArray].Add(outputParam6)


                'input
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "DEM", tagName)
                ' Index 9. The DEM is the only optional input and sits after the outputs, which is
                ' why Validate and Execute check message 9 rather than message 3 for it.
                inputParam = ApConfigGP.GetGPParameterFromApLayer("", _
                                       apLayer, "in_dem_raster", _
                                       ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                       ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(inputParam)

                Return [paramArray]

            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Validates the user's values and, for each of the four inputs 0, 1, 2 and 9 whose message is
    ''' an error, replaces the value with the layer configured for its tag, then validates once
    ''' more. When no error remains and input 0 has a value, each non-empty output 3–8 has its
    ''' properties updated from input 0 and is packed back.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Try
            Dim toberefresh As Boolean
            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue
            Dim apValue As IGPValue
            Dim message As IGPMessage
            Dim gpMessages As IGPMessages

            ' m_parameters is filled here on first use, and again once Execute has released the
            ' manager, and is reused by Execute, which never calls ParameterInfo. Execute therefore
            ' depends on Validate having already set m_parameters and m_gpUtilities.
            If m_parameters Is Nothing OrElse m_apProgMgr Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            ' The code reads message i as the result for parameter i, so the message indices below
            ' follow ParameterInfo's order.
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            message = gpMessages.GetMessage(0)
            ' An invalid polygon input is overwritten with the document's SoilLUPoly layer rather
            ' than only reported, so the user's value is replaced.
            If message.IsError Then
                gpParam = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                Dim tagName As String
                Dim apLayer As ApFramework9.ApLayer
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "SoilLUPoly", tagName)
                apValue = ApConfigGP.GPValueFromApLayer(tagName, apLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(apValue, gpParam)
                ' The flag lets one second validation cover every repaired input instead of
                ' validating after each repair.
                toberefresh = True
            End If

            message = gpMessages.GetMessage(1)
            If message.IsError Then
                gpParam = paramvalues.Element(1)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                Dim tagName As String
                Dim apLayer As ApFramework9.ApLayer
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "SoilLookup", tagName)
                apValue = ApConfigGP.GPValueFromApLayer(tagName, apLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(apValue, gpParam)
                toberefresh = True
            End If


            message = gpMessages.GetMessage(2)
            If message.IsError Then
                gpParam = paramvalues.Element(2)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                Dim tagName As String
                Dim apLayer As ApFramework9.ApLayer
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "LandUseLookup", tagName)
                apValue = ApConfigGP.GPValueFromApLayer(tagName, apLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(apValue, gpParam)
                toberefresh = True
            End If

            ' Only index 9 is checked beyond the first three; indices 3–8 are outputs and are
            ' never refilled here.
            message = gpMessages.GetMessage(9)
            If message.IsError Then
                gpParam = paramvalues.Element(9)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                Dim tagName As String
                Dim apLayer As ApFramework9.ApLayer
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "DEM", tagName)
                apValue = ApConfigGP.GPValueFromApLayer(tagName, apLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(apValue, gpParam)
                toberefresh = True
            End If

            If toberefresh = True Then
                ' The second pass reflects the repaired values, and its messages replace those of
                ' the first pass.
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' Outputs are touched only when no error remains, so properties are never pushed from
            ' a broken input onto the outputs.
            If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then

                Dim gpParam1 As IGPParameter
                Dim gpParam2 As IGPParameter

                Dim gpValue1 As IGPValue
                Dim gpValue2 As IGPValue

                gpParam1 = paramvalues.Element(0)
                gpValue1 = m_gpUtilities.UnpackGPValue(gpParam1)
                'make sure in variables are not null before call the update tagged properties
                If (Not gpValue1.IsEmpty) Then
                    gpParam2 = paramvalues.Element(3)
                    gpValue2 = m_gpUtilities.UnpackGPValue(gpParam2)
                    If (Not gpValue2.IsEmpty) Then
                        ' UpdateOutputProperties receives the environment manager, input 0 and the
                        ' output value, and the value is packed back into its parameter afterwards
                        ' so any change reaches the caller.
                        ApConfigGP.UpdateOutputProperties(envMgr, gpValue1, gpValue2)

                        'repack
                        m_gpUtilities.PackGPValue(gpValue2, gpParam2)
                    End If

                    ' The same update-and-repack step for index 4; indices 5 to 8 follow in the
                    ' same way.
                    gpParam2 = paramvalues.Element(4)
                    gpValue2 = m_gpUtilities.UnpackGPValue(gpParam2)
                    If (Not gpValue2.IsEmpty) Then
                        ApConfigGP.UpdateOutputProperties(envMgr, gpValue1, gpValue2)
                        'repack
                        m_gpUtilities.PackGPValue(gpValue2, gpParam2)
                    End If


                    gpParam2 = paramvalues.Element(5)
                    gpValue2 = m_gpUtilities.UnpackGPValue(gpParam2)
                    If (Not gpValue2.IsEmpty) Then
                        ApConfigGP.UpdateOutputProperties(envMgr, gpValue1, gpValue2)
                        'repack
                        m_gpUtilities.PackGPValue(gpValue2, gpParam2)
                    End If


                    gpParam2 = paramvalues.Element(6)
                    gpValue2 = m_gpUtilities.UnpackGPValue(gpParam2)
                    If (Not gpValue2.IsEmpty) Then
                        ApConfigGP.UpdateOutputProperties(envMgr, gpValue1, gpValue2)
                        'repack
                        m_gpUtilities.PackGPValue(gpValue2, gpParam2)
                    End If

                    gpParam2 = paramvalues.Element(7)
                    gpValue2 = m_gpUtilities.UnpackGPValue(gpParam2)
                    If (Not gpValue2.IsEmpty) Then
                        ApConfigGP.UpdateOutputProperties(envMgr, gpValue1, gpValue2)
                        'repack
                        m_gpUtilities.PackGPValue(gpValue2, gpParam2)
                    End If

                    gpParam2 = paramvalues.Element(8)
                    gpValue2 = m_gpUtilities.UnpackGPValue(gpParam2)
                    If (Not gpValue2.IsEmpty) Then
                        ApConfigGP.UpdateOutputProperties(envMgr, gpValue1, gpValue2)
                        'repack
                        m_gpUtilities.PackGPValue(gpValue2, gpParam2)
                    End If

                End If
            End If

            ' The messages from the last validation pass are returned, the second one when a
            ' repair happened.
            Return gpMessages

        Catch ex As Exception
            ' An exception during validation is returned as an error message.
            Dim errMessages As IGPMessages = New GPMessagesClass
            ' The whole exception text becomes a single error with code 2 in a new message list.
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try

    End Function
    ''' <summary>
    ''' Reloads the Arc Hydro document, repeats Validate's repair of inputs 0, 1, 2 and 9 without
    ''' updating values, then pairs every parameter with its tag in a Hashtable, resolves them into
    ''' ApLayers, runs GreenAmptRasters and, on success, saves the configuration node and adds each
    ''' requested raster to the map. It relies on m_parameters and m_gpUtilities having been set
    ''' during Validate.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        Try
            Dim pMessages As IGPMessages
            Dim refresh As Boolean

            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
            ' Any manager left over from ParameterInfo or Validate is released before a fresh one
            ' is loaded, so Execute works from the document as it is now.
            If Not m_apProgMgr Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_apProgMgr)
            End If
            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXML(m_ahdName)

            ' Both flags are False here: values are only checked, not updated, unlike the calls in
            ' Validate.
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' An error on any parameter already forces the second validation, even when none of
            ' the four inputs below ends up repaired.
            If pMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then

                refresh = True
            End If


            'check input values and refresh all invalid layers maybe linked
            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue
            Dim apValue As IGPValue
            Dim tagName As String
            Dim message1 As IGPMessage
            Dim apLayer As ApFramework9.ApLayer
            ' The same repair as in Validate: an invalid input is replaced by the layer configured
            ' under its tag.
            message1 = pMessages.GetMessage(0)
            If message1.IsError Then
                gpParam = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "SoilLUPoly", tagName)
                apValue = ApConfigGP.GPValueFromApLayer(tagName, apLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(apValue, gpParam)
                refresh = True
            End If

            message1 = pMessages.GetMessage(1)
            If message1.IsError Then
                gpParam = paramvalues.Element(1)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "SoilLookup", tagName)
                apValue = ApConfigGP.GPValueFromApLayer(tagName, apLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(apValue, gpParam)
                refresh = True
            End If


            message1 = pMessages.GetMessage(2)
            If message1.IsError Then
                gpParam = paramvalues.Element(2)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "LandUseLookup", tagName)
                apValue = ApConfigGP.GPValueFromApLayer(tagName, apLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(apValue, gpParam)
                refresh = True
            End If

            message1 = pMessages.GetMessage(9)
            If message1.IsError Then
                gpParam = paramvalues.Element(9)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                        m_configNodeName, m_ahProjName, "DEM", tagName)
                apValue = ApConfigGP.GPValueFromApLayer(tagName, apLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(apValue, gpParam)
                refresh = True
            End If

            If refresh Then
                pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If


            ' If an error is still present after the repair, it is copied into the caller's
            ' messages and nothing runs; the Finally block still releases the manager.
            If pMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                message.AddMessages(pMessages)
                Exit Sub
            End If

            '############################################
            '##process inputs and outputs
            '###########################################
            Dim inParam0 As IGPParameter
            Dim inParam1 As IGPParameter
            Dim inParam2 As IGPParameter
            Dim inParam3 As IGPParameter

            Dim outParam0 As IGPParameter
            Dim outParam1 As IGPParameter
            Dim outParam2 As IGPParameter
            Dim outParam3 As IGPParameter
            Dim outParam4 As IGPParameter
            Dim outParam5 As IGPParameter
            Dim outValue0 As IGPValue
            Dim outValue1 As IGPValue
            Dim outValue2 As IGPValue
            Dim outValue3 As IGPValue
            Dim outValue4 As IGPValue
            Dim outValue5 As IGPValue
            Dim errMessage As String

            ' Values are unpacked in ParameterInfo's order: 0–2 inputs, 3–8 outputs (DCIAGrid,
            ' PctImpGrid, KSatGrid, SStGrid, SSuGrid, PorosityGrid), 9 the DEM.
            inParam0 = paramvalues.Element(0)
            Dim inValue0 As IGPValue = m_gpUtilities.UnpackGPValue(inParam0)
            inParam1 = paramvalues.Element(1)
            Dim inValue1 As IGPValue = m_gpUtilities.UnpackGPValue(inParam1)
            inParam2 = paramvalues.Element(2)
            Dim inValue2 As IGPValue = m_gpUtilities.UnpackGPValue(inParam2)
            outParam0 = paramvalues.Element(3)
            outValue0 = m_gpUtilities.UnpackGPValue(outParam0)
            outParam1 = paramvalues.Element(4)
            outValue1 = m_gpUtilities.UnpackGPValue(outParam1)
            outParam2 = paramvalues.Element(5)
            outValue2 = m_gpUtilities.UnpackGPValue(outParam2)
            outParam3 = paramvalues.Element(6)
            outValue3 = m_gpUtilities.UnpackGPValue(outParam3)
            outParam4 = paramvalues.Element(7)
            outValue4 = m_gpUtilities.UnpackGPValue(outParam4)
            outParam5 = paramvalues.Element(8)
            outValue5 = m_gpUtilities.UnpackGPValue(outParam5)
            inParam3 = paramvalues.Element(9)
            Dim inValue3 As IGPValue = m_gpUtilities.UnpackGPValue(inParam3)

            'create the layers
            Dim hsTemp As Hashtable = New Hashtable
            ' apLayers describes each expected layer by tag, and hsTemp maps the same tags to the
            ' user's values; Hashtable.Add throws on a repeated key, so each tag may be added only
            ' once.
            Dim apLayers As ApFramework9.ApLayers = New ApFramework9.ApLayers
            Dim apFields As ApFramework9.ApFields
            Dim apField As ApFramework9.ApField

            'input layers
            'in_soil_landuse_features
            apLayer = apLayers.Create("SoilLUPoly", True)
            ' Input layers are created with True and output layers with False; each listed field
            ' is created with apYes and a string type and added under its own tag name.
            apFields = apLayer.Fields
            apField = apFields.Create("SoilCode", ApFramework9.ApFieldMustExist.apYes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("LandUseCode", ApFramework9.ApFieldMustExist.apYes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apLayer, apLayer.TagName)
            ' The key is the layer's tag and the value is parameter 0.
            hsTemp.Add(apLayer.TagName, inValue0)

            'in_soil_lookup_table
            apLayer = apLayers.Create("SoilLookup", True)
            apFields = apLayer.Fields
            apField = apFields.Create("SoilCode", ApFramework9.ApFieldMustExist.apYes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("KSat", ApFramework9.ApFieldMustExist.apYes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("SoilStorage", ApFramework9.ApFieldMustExist.apYes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("SoilSuction", ApFramework9.ApFieldMustExist.apYes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("Porosity", ApFramework9.ApFieldMustExist.apYes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apLayer, apLayer.TagName)
            hsTemp.Add(apLayer.TagName, inValue1)

            'in_landuse_lookup_table
            apLayer = apLayers.Create("LandUseLookup", True)
            apFields = apLayer.Fields
            apField = apFields.Create("LandUseCode", ApFramework9.ApFieldMustExist.apYes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("PctImp", ApFramework9.ApFieldMustExist.apYes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DCIA", ApFramework9.ApFieldMustExist.apYes, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apLayer, apLayer.TagName)
            hsTemp.Add(apLayer.TagName, inValue2)

            'in_dem
            apLayer = apLayers.Create("DEM", True)
            ' The DEM layer declares no fields, unlike the other three inputs.
            apLayers.Add(apLayer, apLayer.TagName)
            hsTemp.Add(apLayer.TagName, inValue3)

            'output layers
            'out_ksat_raster
            apLayer = apLayers.Create("KSatGrid", False)
            ' Output layers are created in a different order from their parameter indices, so each
            ' is tied to its value only through its tag, for example KSatGrid to outValue2, which
            ' comes from index 5.
            apLayers.Add(apLayer, apLayer.TagName)
            hsTemp.Add(apLayer.TagName, outValue2)

            'out_sst_raster
            apLayer = apLayers.Create("SStGrid", False)
            apLayers.Add(apLayer, apLayer.TagName)
            hsTemp.Add(apLayer.TagName, outValue3)

            'out_ssu_raster
            apLayer = apLayers.Create("SSuGrid", False)
            apLayers.Add(apLayer, apLayer.TagName)
            hsTemp.Add(apLayer.TagName, outValue4)

            'out_porosity_raster
            apLayer = apLayers.Create("PorosityGrid", False)
            apLayers.Add(apLayer, apLayer.TagName)
            hsTemp.Add(apLayer.TagName, outValue5)

            'out_dcia_raster
            apLayer = apLayers.Create("DCIAGrid", False)
            apLayers.Add(apLayer, apLayer.TagName)
            hsTemp.Add(apLayer.TagName, outValue0)

            'out_pctimp_raster
            apLayer = apLayers.Create("PctImpGrid", False)
            apLayers.Add(apLayer, apLayer.TagName)
            hsTemp.Add(apLayer.TagName, outValue1)

            '##########finish creating layers; get instrongly typed variables
            Dim apFeaClasses As ApFramework9.ApLayers 'feature classes
            ' Resolves the described layers against the project configuration and the supplied
            ' values; any text left in errMessage stops the run with error code 2 before the
            ' operation starts.
            apFeaClasses = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, _
                m_configNodeName, m_ahProjName, apLayers, hsTemp, errMessage)
            ' A string still Nothing compares equal to "" in VB, so an errMessage that was never
            ' set counts as success.
            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Sub
            End If

            '#################################################
            '##Calling GP Tool
            '#################################################
            ApHydro.ArcHydroOp.GreenAmptRasters(apFeaClasses, 0, trackcancel, message, errMessage)

            '############ unpack outputparams
            If errMessage <> "" Then
                ' GreenAmptRasters reports failure through errMessage as well as through message;
                ' any text here ends the run before the configuration is saved or any output is
                ' added to the map.
                message.AddError(2, errMessage)
                Exit Sub
            End If

            ' The configuration node held by the manager is written back to the Arc Hydro document
            ' only after the operation has succeeded.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            ' Adding to the map happens only when the utilities allow it, and only for outputs the
            ' user filled in; outputs left empty get no value here.
            If (m_gpUtilities.CanAddToMap) Then
                'out_ksat_raster as KSatGrid
                If outValue2.IsEmpty = False Then
                    Dim rasterValue As IGPValue
                    tagName = "KSatGrid"
                    apLayer = apFeaClasses.GetApLayerByTagName(tagName)
                    ' The raster path is TargetLocation and Name joined with a backslash, so a
                    ' TargetLocation of ...\Layers with Name ksat1 gives ...\Layers\ksat1; that
                    ' value is packed into the output parameter, added to the map under Name, and
                    ' the parameter text is set to the same path.
                    rasterValue = m_gpUtilities.CreateParameterValue(apLayer.TargetLocation & "\" & apLayer.Name, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(rasterValue, outParam2)
                    m_gpUtilities.AddToMap(rasterValue, apLayer.Name, False, Nothing)
                    outParam2.Value.SetAsText(apLayer.TargetLocation & "\" & apLayer.Name)
                End If

                'out_sst_raster as SStGrid
                If outValue3.IsEmpty = False Then
                    Dim rasterValue As IGPValue
                    tagName = "SStGrid"
                    apLayer = apFeaClasses.GetApLayerByTagName(tagName)
                    ' The same steps for SStGrid, written into index 6.
                    rasterValue = m_gpUtilities.CreateParameterValue(apLayer.TargetLocation & "\" & apLayer.Name, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(rasterValue, outParam3)
                    m_gpUtilities.AddToMap(rasterValue, apLayer.Name, False, Nothing)
                    outParam3.Value.SetAsText(apLayer.TargetLocation & "\" & apLayer.Name)
                End If

                'out_ssu_raster as SSuGrid
                If outValue4.IsEmpty = False Then
                    Dim rasterValue As IGPValue
                    tagName = "SSuGrid"
                    apLayer = apFeaClasses.GetApLayerByTagName(tagName)
                    ' The same steps for SSuGrid, written into index 7.
                    rasterValue = m_gpUtilities.CreateParameterValue(apLayer.TargetLocation & "\" & apLayer.Name, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(rasterValue, outParam4)
                    m_gpUtilities.AddToMap(rasterValue, apLayer.Name, False, Nothing)
                    outParam4.Value.SetAsText(apLayer.TargetLocation & "\" & apLayer.Name)
                End If

                'out_porosity_raster as PorosityGrid
                If outValue5.IsEmpty = False Then
                    Dim rasterValue As IGPValue
                    tagName = "PorosityGrid"
                    apLayer = apFeaClasses.GetApLayerByTagName(tagName)
                    ' The same steps for PorosityGrid, written into index 8.
                    rasterValue = m_gpUtilities.CreateParameterValue(apLayer.TargetLocation & "\" & apLayer.Name, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(rasterValue, outParam5)
                    m_gpUtilities.AddToMap(rasterValue, apLayer.Name, False, Nothing)
                    outParam5.Value.SetAsText(apLayer.TargetLocation & "\" & apLayer.Name)
                End If

                'out_pctimp_raster as PctImpGrid
                If outValue1.IsEmpty = False Then
                    Dim rasterValue As IGPValue
                    tagName = "PctImpGrid"
                    apLayer = apFeaClasses.GetApLayerByTagName(tagName)
                    ' The same steps for PctImpGrid, written into index 4.
                    rasterValue = m_gpUtilities.CreateParameterValue(apLayer.TargetLocation & "\" & apLayer.Name, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(rasterValue, outParam1)
                    m_gpUtilities.AddToMap(rasterValue, apLayer.Name, False, Nothing)
                    outParam1.Value.SetAsText(apLayer.TargetLocation & "\" & apLayer.Name)
                End If

                'out_dcia_raster as DCIAGrid
                If outValue0.IsEmpty = False Then
                    Dim rasterValue As IGPValue
                    tagName = "DCIAGrid"
                    apLayer = apFeaClasses.GetApLayerByTagName(tagName)
                    ' The same steps for DCIAGrid, written into index 3.
                    rasterValue = m_gpUtilities.CreateParameterValue(apLayer.TargetLocation & "\" & apLayer.Name, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(rasterValue, outParam0)
                    m_gpUtilities.AddToMap(rasterValue, apLayer.Name, False, Nothing)
                    outParam0.Value.SetAsText(apLayer.TargetLocation & "\" & apLayer.Name)
                End If
            End If

        Catch ex As Exception
            ' The full exception text becomes a single error with code 2; the Finally block still
            ' runs after this.
            message.AddError(2, ex.ToString)
            Exit Sub
        Finally
            ' Releasing and clearing the manager on every exit path means the next Validate call
            ' finds it Nothing and rebuilds the parameter list from the document.
            If Not m_apProgMgr Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_apProgMgr)
                m_apProgMgr = Nothing
            End If
        End Try
    End Sub

#End Region

End Class
