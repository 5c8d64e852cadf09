' Defines two ArcGIS geoprocessing tools exposed to COM. AHXMLExchangeTransform applies an XSL or
' XSLT stylesheet to an XML file, writes the result to a chosen output path and then sets a
' derived "complete" flag. RasterCatalogTest resolves two raster series inputs through the
' ApFramework configuration and reports any resolution message as an error. In each tool,
' ParameterInfo builds the parameter list and creates the GPUtilities instance. Validate and
' Execute reuse that instance and the cached parameter array, so ParameterInfo, directly or
' through Validate's lazy load, has to run before Execute.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
'Geoprocessor class is defined in Geoprocessing 
#Region "AHXMLExchangeTransform"
''' <summary>
''' The ComClass attribute supplies the class, interface and event GUIDs used when the class is
''' exposed to COM, and the ProgId gives it a stable registry name.
''' </summary>
<Microsoft.VisualBasic.ComClass("d3c61456-3ba0-4125-bf6c-919075ec467f", "74859d35-be2b-44d3-aa2e-c754db646aff", "ea008ed7-8c6f-40e1-9f1c-b6a0d8b468f2")> _
<Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHXMLExchangeTransform")> _
Public Class AHXMLExchangeTransform
    Implements IGPFunction2
    ''' <summary>
    ''' Returned unchanged by MetadataFile; set once in the constructor.
    ''' </summary>
    Private m_metaDataFile As String
    ''' <summary>
    ''' Created inside ParameterInfo rather than in the constructor, so Validate and Execute depend
    ''' on ParameterInfo having run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_geoProcessor As IGeoProcessor2
    ''' <summary>
    ''' Starts as the parameter definitions from ParameterInfo; UpdateParameters later overwrites it
    ''' with the live values it is given.
    ''' </summary>
    Private m_parameters As IArray
    Private m_helpContextID As Long


    Public Sub New()
        m_metaDataFile = "TransformXML_archydro.xml"
        m_helpContextID = 60070003
        m_geoProcessor = New GeoProcessor
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return "TransformXML"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return "Transform XML"
        End Get
    End Property

    ''' <summary>
    ''' The order in which parameters are added sets the indexes Execute reads: 0 is the XML source,
    ''' 1 the stylesheet, 2 the output file and 3 the derived completion flag. Reordering here would
    ''' break Execute.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray
        Get

            Try
                Dim parameters As IArray
                parameters = New Array

                ' Replaced with a fresh instance on every call, so each read of ParameterInfo
                ' discards the previous utilities object.
                m_gpUtilities = New GPUtilities

                Dim inFile0 As IGPFileDomain = New GPFileDomain
                inFile0.AddType("xml")
                Dim output0 As IGPParameterEdit3 = ApConfigGP.GetGPParameterFile(inFile0, "", "input_xmlfile", "Input XML File for Transform", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(output0)

                ' One domain accepts both stylesheet extensions, so .xsl and .xslt files both
                ' pass.
                Dim inFile1 As IGPFileDomain = New GPFileDomain
                inFile1.AddType("xsl")
                inFile1.AddType("xslt")

                output0 = ApConfigGP.GetGPParameterFile(inFile1, "", "input_xslfile", "Input XSL File for Transform", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(output0)

                ' The output parameter gets no file domain, so no extension filter is passed for
                ' the target file.
                Dim outFile As IGPFileDomain = Nothing
                output0 = ApConfigGP.GetGPParameterFile(outFile, "", "output_file", "Output File (With Extension)", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(output0)


                ' Derived output parameter that the user never fills in; Execute writes "True"
                ' into it after a successful transform.
                output0 = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                parameters.Add(output0)

                Return parameters

            Catch ex As Exception
                ' On failure, the exception is logged and the getter returns Nothing, because no
                ' value is assigned on this path.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Forces a collection and waits for finalizers so that unreachable COM wrappers
                ' created while building the parameters are released before control returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Loads the parameter definitions lazily. When updateValues is set, it first lets
    ''' UpdateParameters replace the cached array, then runs the standard internal validation and
    ''' passes the result through UpdateMessages. Exceptions are logged and the function returns
    ''' Nothing.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Try

            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If
            Dim result As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Me.UpdateMessages(paramvalues, envMgr, result)
            Return result
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Try

            ' Uses whatever m_parameters holds at this point, which is either the ParameterInfo
            ' definitions or the values last stored by UpdateParameters.
            Dim result As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)


            'start to execute the script
            Dim ipParameter As IGPParameter
            Dim ipValue As IGPValue
            ipParameter = paramvalues.Element(0)
            ipValue = m_gpUtilities.UnpackGPValue(ipParameter)

            Dim ipoutParameter As IGPParameter
            Dim ipoutValue As IGPValue
            ' Despite the variable name, index 1 holds the stylesheet path, not an output.
            ipoutParameter = paramvalues.Element(1)
            ipoutValue = m_gpUtilities.UnpackGPValue(ipoutParameter)

            Dim ipsourceParameter As IGPParameter
            Dim ipsourceValue As IGPValue
            ' Index 2 holds the target path, which is written rather than read.
            ipsourceParameter = paramvalues.Element(2)
            ipsourceValue = m_gpUtilities.UnpackGPValue(ipsourceParameter)

            Dim sourcefilename As String = ipValue.GetAsText
            Dim sourcexsltFileName As String = ipoutValue.GetAsText

            Dim targetfilename As String = ipsourceValue.GetAsText
            ' Only the two inputs are checked, because the target is written rather than read. A
            ' missing input adds an error and leaves the completion flag unset.
            If Not System.IO.File.Exists(sourcefilename) Then
                message.AddError(2, sourcefilename & " does not exist!")
                Exit Sub
            End If
            If Not System.IO.File.Exists(sourcexsltFileName) Then
                message.AddError(2, sourcexsltFileName & " does not exist!")
                Exit Sub
            End If


            Dim gde As GISXDE.GXDE
            gde = New GISXDE.GXDE()
            ' Arguments are passed in the order stylesheet, source, target. Any exception thrown
            ' here skips the completion flag and is reported through the catch block below.
            gde.newGDEExporter().Transform(sourcexsltFileName, sourcefilename, targetfilename)
            Dim ipoutput As IGPParameter
            ' Index 3 is the derived Boolean "Output Complete" parameter defined last in
            ' ParameterInfo.
            ipoutput = paramvalues.Element(3)

            ipoutput.Value.SetAsText("True")

        Catch ex As Exception
            ' Reports every failure, including a missing m_gpUtilities when ParameterInfo never
            ' ran, as a message with code 2 instead of letting the exception escape.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            ' The lookup key must match the Name property, "TransformXML", for the factory to
            ' return this tool's name object.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory

            Return factory.GetFunctionName("TransformXML")
        End Get

    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer
        Get
            ' The stored Long is narrowed with CInt; the constant set in the constructor fits
            ' within Integer range.
            Return CInt(Me.m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property DialogCLSID1 As UID Implements IGPFunction2.DialogCLSID
        Get
        End Get
    End Property

    ReadOnly Property DisplayName1 As String Implements IGPFunction2.DisplayName
        Get
        End Get
    End Property

    Sub Execute1(paramvalues As IArray, TrackCancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages) Implements IGPFunction2.Execute
    End Sub

    ReadOnly Property FullName1 As IName Implements IGPFunction2.FullName
        Get
        End Get
    End Property

    Function GetRenderer1(pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
    End Function

    ReadOnly Property HelpContext1 As Integer Implements IGPFunction2.HelpContext
        Get
        End Get
    End Property

    ReadOnly Property HelpFile1 As String Implements IGPFunction2.HelpFile
        Get
        End Get
    End Property

    Function IsLicensed1() As Boolean Implements IGPFunction2.IsLicensed
    End Function

    ReadOnly Property MetadataFile1 As String Implements IGPFunction2.MetadataFile
        Get
        End Get
    End Property

    ReadOnly Property Name1 As String Implements IGPFunction2.Name
        Get
        End Get
    End Property

    ReadOnly Property ParameterInfo1 As IArray Implements IGPFunction2.ParameterInfo
        Get
        End Get
    End Property

    ''' <summary>
    ''' Any exception is caught and written to the log.
    ''' </summary>
    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try

            If Messages.IsError Then
            Else
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the incoming values as the parameter array, so later InternalValidate calls in
    ''' Validate and Execute treat them as the definitions to check against.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Function Validate1(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
    End Function

End Class
#End Region
#Region "TestGPFunction"

''' <summary>
''' Registered for COM in the same way as the transform tool, with its own GUIDs and ProgId.
''' </summary>
<Microsoft.VisualBasic.ComClass("26710e19-f7b2-4696-8537-d3311aeb6ca1", "7bdd3cae-db81-4c4f-a729-144c16810550", "b941b0d3-171c-4419-bbc6-ba15ced1df32")> _
<Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroGPTools.RasterCatalogTest")> _
Public Class RasterCatalogTest
    Implements IGPFunction

    Private m_gpUtilities As IGPUtilities2
    Private m_geoProcessor As IGeoProcessor2
    Private m_parameters As IArray
    Private m_helpContextID As Long
    ''' <summary>
    ''' m_configNodeName is Nothing on the first ParameterInfo call. It is filled from LoadXml only
    ''' when no progress manager is found in the map.
    ''' </summary>
    Private m_ahProjName, m_configNodeName As String
    ''' <summary>
    ''' Shared with Execute, which passes it to the layer resolver together with the configuration
    ''' node and project names.
    ''' </summary>
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    Private m_ahdName As String

    Public Sub New()
        m_helpContextID = 60020002
        m_geoProcessor = New GeoProcessor
    End Sub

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

            ' The GPUtilities object is created once and reused, unlike in the transform tool,
            ' which recreates it on every call.
            Try

                Dim parameters As IArray

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                ' Looks for a progress manager tied to ArcHydroTools.xml in the current map. If
                ' none is found, a standalone one is created from the file in the application
                ' path, and in that case m_ahProjName stays unset.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework.ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                parameters = New ESRI.ArcGIS.esriSystem.Array
                Dim output0, input0 As IGPParameterEdit3
                input0 = New GPParameter
                output0 = New GPParameter
                Dim displayString As String

                Dim pApLayer1 As ApFramework.ApLayer
                Dim pApLayer2 As ApFramework.ApLayer

                ' Both layer lookups use the same tag names, RasterSeries1 and RasterSeries2, that
                ' Execute builds and resolves later, so the names must stay in step.
                pApLayer1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RasterSeries1", displayString, True, ApFramework.ApLayer.ApLayerType.Napp_RasterSeries, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, , , )
                ' The input parameter gets an empty display string. The output below reuses the
                ' displayString variable that was passed to both lookups.
                input0 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer1, "in_rasterseries", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(input0)

                pApLayer2 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RasterSeries2", displayString, True, ApFramework.ApLayer.ApLayerType.Napp_RasterSeries, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, , , )
                output0 = ApConfigGP.GetGPParameterFromApLayer(displayString, pApLayer2, "out_rasterseries", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)

                parameters.Add(output0)

                Return parameters


            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
                ' On any error the definitions come back as Nothing after the exception is logged.
                Return Nothing
            Finally
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Loads the definitions lazily and returns the internal validation result. Exceptions are
    ''' swallowed without logging, and the caller then receives Nothing.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            'For all cases
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            Return m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try


            If m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity = 2 Then

            End If

            Dim ipParameter As IGPParameter
            Dim ipValue As IGPValue

            'get input rasters
            ipParameter = paramvalues.Element(0)
            ipValue = m_gpUtilities.UnpackGPValue(ipParameter)
            ' Maps each layer tag name to its unpacked GP value. Hashtable.Add throws on a
            ' repeated key, so the two tag names must differ.
            Dim qType As New Hashtable
            Dim pApLayers As New ApFramework.ApLayers
            Dim pApLayer As ApFramework.ApLayer
            Dim pApField As ApFramework.ApField
            Dim outDisplayString As String

            ' The first series is created with the flag set to True, and its date fields use
            ' NotCheck, so their presence is not required.
            pApLayer = pApLayers.Create("RasterSeries1", True)
            With pApLayer.Fields
                pApField = .Create("StartDate", ApFramework.ApField.ApFieldMustExist.NotCheck)
                .Add(pApField, pApField.TagName)
                pApField = .Create("EndDate", ApFramework.ApField.ApFieldMustExist.NotCheck)
                .Add(pApField, pApField.TagName)

            End With

            pApLayers.Add(pApLayer, pApLayer.TagName)
            qType.Add(pApLayer.TagName, ipValue)
            ipParameter = paramvalues.Element(1)
            ipValue = m_gpUtilities.UnpackGPValue(ipParameter)

            ' The second series is created with the flag set to False, and its StartDate and
            ' EndDate fields are marked MustExist, so the resolver is asked to require both.
            pApLayer = pApLayers.Create("RasterSeries2", False)
            With pApLayer.Fields
                pApField = .Create("StartDate", ApFramework.ApField.ApFieldMustExist.MustExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("EndDate", ApFramework.ApField.ApFieldMustExist.MustExist)
                .Add(pApField, pApField.TagName)

            End With

            pApLayers.Add(pApLayer, pApLayer.TagName)
            qType.Add(pApLayer.TagName, ipValue)

            Dim pApLayers2 As ApFramework.ApLayers
            ' Resolves the template layers against the supplied values. Any problem text is
            ' returned through outDisplayString.
            pApLayers2 = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, qType, outDisplayString, Nothing, , False)
            pApLayer = pApLayers2.GetApLayerByTagName("RasterSeries2")
            Dim feaCls As IFeatureClass

            ' The cast runs before the outDisplayString check. If RasterSeries2 did not resolve to
            ' a feature layer, the cast or the null access throws, and the exception text is
            ' reported instead of the resolver's message.
            feaCls = (CType(pApLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass)

            ' A non-empty resolver message is turned into an error with code 2.
            If outDisplayString <> "" Then
                message.AddError(2, outDisplayString)

            End If

        Catch ex As Exception
            ' Any exception thrown in Execute is reported as a message with code 2 and does not
            ' propagate.
            message.AddError(2, ex.ToString)
        End Try


    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            ' The key matches the Name property so the factory returns this tool's name object.
            Return factory.GetFunctionName("RasterCatalogTest")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            ' Narrows the stored Long to Integer, in the same way as the transform tool.
            Return CInt(Me.m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

End Class
#End Region
