' Runs a geoprocessing tool that exports subwatershed features and Green and Ampt rainfall excess
' data to an ICPR input XML file. ParameterInfo builds four parameters from the Arc Hydro document
' and project named in the geoprocessor environment. Validate caches those parameters and repairs
' an invalid subwatershed value. Execute resolves the subwatershed layer and stores the RAI and
' target folders under the GreenAmptCalculation function params. It then copies .rai files next to
' the output, exports the geodatabase to an intermediate XML, transforms that into the chosen file
' and saves the document. Execute reads m_parameters, which only Validate sets, and m_gpUtilities,
' which only ParameterInfo sets, so both must run before Execute.
Imports System.Xml
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The COM attributes register the class under these three GUIDs and this ProgId, which is how the
''' geoprocessing framework creates the tool.
''' </summary>
<ComClass(AHExportToICPRSCS.ClassId, AHExportToICPRSCS.InterfaceId, AHExportToICPRSCS.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHExportToICPRSCS")> _
Public Class AHExportToICPRSCS
    Implements IGPFunction

#Region "Constant GUIDs"
    ''' <summary>
    ''' Changing any of these GUIDs gives the class a new COM identity, so existing registrations
    ''' would no longer resolve to it.
    ''' </summary>
    Public Const ClassId As String = "5fb33b9f-5c9a-4fb9-b254-a95aa8006da0"
    Public Const InterfaceId As String = "86a8314d-8f74-4ac8-8679-03657d2399a2"
    Public Const EventsId As String = "62a05d53-7d8b-46cc-9d13-12e14ac1e51b"
#End Region

#Region "Class Members"
    Private m_metaDataFile As String = "ExportToICPRGARainfallExcess_archydro.xml"
    Private m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Parameter definitions cached on the first Validate call; Execute validates incoming values
    ''' against this cache.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Document path and project name come from the "ahdocument" and "ahprojectname" environment
    ''' values, and Execute reads them again.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_helpContextID As Long ' Help topic ID in the Help File

    ''' <summary>
    ''' Manager that loads the Arc Hydro document; Execute replaces it with a fresh instance, so
    ''' state loaded here does not carry into a run.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Config node name returned by LoadXml, used as the key for every function param read or
    ''' write.
    ''' </summary>
    Private m_configNodeName As String
    Private m_geoProcessor As IGeoProcessor


#End Region

    Public Sub New()
        m_helpContextID = 60060005 'AH Online Help is 60060005
        m_geoProcessor = New GeoProcessor
    End Sub

#Region "IGPFunction"

    Public ReadOnly Property Name() As String Implements _
                           ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Must match the name FullName passes to the factory, or the factory lookup will not
            ' find this tool.
            Name = "ExportToICPRGARainfallExcess"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements _
                           ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Export to ICPR Green and Ampt Rainfall Excess"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements _
                           ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try


                Dim pFolderParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
                Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit

                Dim pArray As IArray = New Array

                ' Outside ArcMap an empty array is returned, and none of the member fields below
                ' are initialised.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    'we are not in ArcMap
                    Return pArray
                End If

                Me.m_gpUtilities = New GPUtilities

                Me.m_ahdName = CType(m_geoProcessor.GetEnvironmentValue("ahdocument"), String)
                Me.m_ahProjName = CType(m_geoProcessor.GetEnvironmentValue("ahprojectname"), String)

                ' The name returned by CheckAndCreateAHD replaces the environment value before the
                ' document is loaded.
                Me.m_ahdName = ApConfigGP.CheckAndCreateAHD(Me.m_ahdName)
                Me.m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                Me.m_configNodeName = Me.m_apProgMgr.LoadXml(Me.m_ahdName)

                Dim strErrMessage As String
                ' Any error text returned by GetApLayer is ignored here; the parameter is built
                ' from whatever layer came back.
                Dim pAPLayer As ApFramework9.ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", strErrMessage)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pAPLayer, "in_subwatershed_features")

                pArray.Add(pGPParam)

                'Pick up rai files location from .ahd, which should be got from Current project's SCS rain folder (Watershed folder)
                Dim strRaiDir As String
                ' The default folder comes from the in-map manager, and Execute writes the chosen
                ' folder back to the same key, so the last folder used becomes the next default.
                strRaiDir = ApConfigGP.ApProgMgrInMap.GetFunctionParam(Me.m_configNodeName, "GreenAmptCalculation", "RAIDirectory")
                pFolderParam = ApConfigGP.GetGPParameterFolder(strRaiDir, "rai_path", "RAI Path - Green and Ampt Excess Rain")

                pArray.Add(pFolderParam)

                'Get current function XML target directory
                Dim strValue As String
                ' Default output path is the raster location, a backslash, the project name and a
                ' fixed suffix; for raster location C:\Proj and project P1 this gives
                ' C:\Proj\P1_ExportICPRGAExcess.xml.
                strValue = Me.m_apProgMgr.GetRasterLocation(Me.m_configNodeName) & "\" & Me.m_ahProjName & "_ExportICPRGAExcess.xml"


                ' Restricts the output file parameter to the xml extension.
                Dim pFileDomain As New GPFileDomain
                pFileDomain.AddType("xml")

                pGPParam = ApConfigGP.GetGPParameterFile(CType(pFileDomain, ESRI.ArcGIS.Geodatabase.IGPDomain), strValue, "icprexport_xmlpath", _
                  "Export Location for ICPR XML - Green and Ampt Excess Rain", esriGPParameterDirection.esriGPParameterDirectionOutput)

                pArray.Add(pGPParam)

                ' Derived boolean that starts False; Execute sets it to True only after every
                ' export step has finished.
                pGPParam = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                pArray.Add(pGPParam)

                ' The order of the four Adds fixes the indices 0 to 3 that Execute reads with
                ' Element, so reordering them breaks Execute.
                Return pArray

            Catch ex As Exception
                ' On any exception the error is only written to the trace output, and Nothing is
                ' returned as the parameter list.
                System.Diagnostics.Trace.WriteLine("ExportToICPRGARainfallExcess ParameterInfo: " & ex.ToString())
                Return Nothing
            End Try


        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements _
                           ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            Dim blnResetInputValues As Boolean = False
            ' Lazily caches the parameter definitions on the first call; later calls reuse them.
            If Me.m_parameters Is Nothing Then
                '  If the object is not yet initialized
                '  Initialize the member variable holding parameter information
                Me.m_parameters = Me.ParameterInfo
            End If

            Dim paramMessages As IGPMessages
            ' Only the first message is checked, and it is treated as the result for the
            ' subwatershed parameter at index 0.
            paramMessages = Me.m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Dim paramMessage As IGPMessage = paramMessages.GetMessage(0)
            ' On error, the subwatershed value is overwritten with one built from the configured
            ' Subwatershed layer, and validation runs again so the messages reflect the repaired
            ' value.
            If paramMessage.IsError Then
                Dim pUIDGPParam As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                Dim pUIDGPValue As IGPValue = Me.m_gpUtilities.UnpackGPValue(pUIDGPParam)
                Dim strErrString As String
                Dim pAPLayer As ApFramework9.ApLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "Subwatershed", strErrString)
                Dim pGPValue As IGPValue = ApConfigGP.GPValueFromApLayer(strErrString, pAPLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                Me.m_gpUtilities.PackGPValue(pGPValue, pUIDGPParam)
                blnResetInputValues = True
            End If
            If blnResetInputValues Then
                '  Get any unpopulated required parameters to display tooltip 
                '  information.
                paramMessages = Me.m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If
            Return paramMessages

        Catch ex As Exception
            ' Any exception yields Nothing instead of a message set.
            Return Nothing
        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements _
                           ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try

            Dim paramMessages As IGPMessages
            ' Applies the same repair as Validate, but with updateValues False, so values are
            ' checked and not altered by validation.
            paramMessages = Me.m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)
            Dim paramMessage As IGPMessage = paramMessages.GetMessage(0)
            Dim blnResetInputValues As Boolean
            If paramMessage.IsError Then
                Dim pUIDGPParam As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                Dim pUIDGPValue As IGPValue = Me.m_gpUtilities.UnpackGPValue(pUIDGPParam)
                Dim strErrString As String
                Dim pAPLayerErr As ApFramework9.ApLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "Subwatershed", strErrString)
                Dim pGPValue As IGPValue = ApConfigGP.GPValueFromApLayer(strErrString, pAPLayerErr, esriGPParameterDirection.esriGPParameterDirectionInput)
                Me.m_gpUtilities.PackGPValue(pGPValue, pUIDGPParam)
                blnResetInputValues = True
            End If
            If blnResetInputValues Then
                '  Get any unpopulated required parameters to display tooltip 
                '  information.
                paramMessages = Me.m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)
            End If

            ' After the repair attempt, a remaining error on the first message stops the run with
            ' a fixed error text.
            blnResetInputValues = False
            paramMessage = paramMessages.GetMessage(0)
            If paramMessage.IsError Then
                message.AddError(2, "in_subwatershed_features not defined properly.")
                blnResetInputValues = True
            End If
            If blnResetInputValues Then
                Return
            End If

            Dim pUIDGPParam2 As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
            Dim pUIDGPValue2 As IGPValue = Me.m_gpUtilities.UnpackGPValue(pUIDGPParam2)

            Me.m_ahdName = CType(m_geoProcessor.GetEnvironmentValue("ahdocument"), String)
            Me.m_ahProjName = CType(m_geoProcessor.GetEnvironmentValue("ahprojectname"), String)

            ' A fresh manager reloads the document from the environment path, without the
            ' CheckAndCreateAHD step that ParameterInfo uses.
            Me.m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
            Me.m_configNodeName = Me.m_apProgMgr.LoadXml(Me.m_ahdName)
            ' The hash table maps the template layer's tag to the user's GP value, so
            ' GetApLayersByGPValueCollection can pair each template with its input.
            Dim pHTable As System.Collections.Hashtable = New System.Collections.Hashtable

            Dim pAPLayers As ApFramework9.ApLayers = New ApFramework9.ApLayersClass
            ' Template Subwatershed layer whose HydroID and Name string fields are created with
            ' apAddIfNotExist.
            Dim pAPLayer As ApFramework9.ApLayer = pAPLayers.Create("Subwatershed", True)

            'Create APDefaultField instance
            Dim pApFields As ApFramework9.ApFields
            pApFields = pAPLayer.Fields

            Dim pApField As ApFramework9.ApField
            pApField = pApFields.Create("HydroID", ApFramework9.ApFieldMustExist.apAddIfNotExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("Name", ApFramework9.ApFieldMustExist.apAddIfNotExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pApField, pApField.TagName)

            '(Add them to the collection)
            pAPLayers.Add(pAPLayer, pAPLayer.TagName)

            pHTable.Add(pAPLayer.TagName, pUIDGPValue2)

            Dim pLayers As ApFramework9.ApLayers
            Dim strMsg As String
            ' Any non-empty message means the layer could not be resolved, and the run stops
            ' before any file or param is written.
            pLayers = ApConfigGP.GetApLayersByGPValueCollection(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, pAPLayers, pHTable, strMsg)
            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Exit Sub
            End If

            ' Index 1 is the RAI folder parameter added second in ParameterInfo.
            Dim pRaiDirGPParam As IGPParameter = CType(paramvalues.Element(1), IGPParameter)
            Dim pRaiDirGPValue As IGPValue = Me.m_gpUtilities.UnpackGPValue(pRaiDirGPParam)
            Dim strRaiDir As String
            strRaiDir = pRaiDirGPValue.GetAsText

            'Set Rai Directory in Function param
            Me.m_apProgMgr.SetFunctionParam(Me.m_configNodeName, "GreenAmptCalculation", "RAIDirectory", strRaiDir)

            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                ApConfigGP.ApProgMgrInMap.SetFunctionParam(Me.m_configNodeName, "GreenAmptCalculation", "RAIDirectory", strRaiDir)
            End If

            'Set up  TargetDirectory for ICPR input XML file for current function definition
            Dim pXMLExportGPParam As IGPParameter = CType(paramvalues.Element(2), IGPParameter)
            Dim pXMLExportGPValue As IGPValue = Me.m_gpUtilities.UnpackGPValue(pXMLExportGPParam)
            Dim sFullPath As System.IO.FileInfo

            ' The target directory is the folder of the output file; for C:\Out\model.xml it is
            ' C:\Out.
            sFullPath = New System.IO.FileInfo(pXMLExportGPValue.GetAsText)
            Dim strTargetDir As String = sFullPath.DirectoryName


            'Set XML Target Directory in Function param
            Me.m_apProgMgr.SetFunctionParam(Me.m_configNodeName, "GreenAmptCalculation", "XMLTargetDirectory", strTargetDir)

            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                ApConfigGP.ApProgMgrInMap.SetFunctionParam(Me.m_configNodeName, "GreenAmptCalculation", "XMLTargetDirectory", strTargetDir)
            End If

            'copy all rai file from rai Location in current project folder to strTargetDir
            If System.IO.Directory.Exists(strRaiDir) Then
                'strRaiDir is:   *\rai
                Dim strTheTragetRaiDirectory As String = strTargetDir + "\RAI"
                If Not System.IO.Directory.Exists(strTheTragetRaiDirectory) Then
                    System.IO.Directory.CreateDirectory(strTheTragetRaiDirectory)
                End If
                ApConfigGP.CopyFiles(strRaiDir, strTheTragetRaiDirectory, "rai")

            End If

            'first export to intermediate xml file

            Dim strICPRTmpFileName As String
            ' The intermediate file has a fixed name inside the target directory, so every run
            ' uses the same path.
            strICPRTmpFileName = "GIS2ICPRTmpFileGAExcess.xml"

            Dim strExportControlLoc As String
            ' The stored control file location is joined to the application path by plain
            ' concatenation, with no separator added.
            strExportControlLoc = Me.m_apProgMgr.GetFunctionParam(Me.m_configNodeName, "GreenAmptCalculation", "ICPRExportControlGAExcess")
            strExportControlLoc = ApConfigBasic.getAppPath() & strExportControlLoc

            Dim strError As String
            ' The export uses the in-map manager, not this run's manager; a non-empty strError
            ' stops the run before the transform.
            ArcHydroOp.ExportGDBToXML(ApConfigGP.ApProgMgrInMap, strTargetDir, strICPRTmpFileName, _
               strExportControlLoc, Me.m_configNodeName, Me.m_ahProjName, CInt(Me.m_apProgMgr.iProgDebug), _
               trackcancel, message, strError)
            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If


            ' The full intermediate path is rebuilt here because the export call received the
            ' directory and file name separately.
            strICPRTmpFileName = strTargetDir & "\" & strICPRTmpFileName


            Dim sICPRGADataFullname As String
            sICPRGADataFullname = sFullPath.FullName

            'Transform to GIS2ICPRTmpFileGAExcess.xml to keep data integrity (pln,bas,pre...)
            Dim strICPRGATransformFile As String
            ' The transform file location is resolved the same way as the export control file: a
            ' stored relative value appended to the application path.
            strICPRGATransformFile = Me.m_apProgMgr.GetFunctionParam(Me.m_configNodeName, "GreenAmptCalculation", "GWIS2ICPRXMLGAExcess")
            strICPRGATransformFile = ApConfigBasic.getAppPath() & strICPRGATransformFile

            ' Transforms the intermediate XML into the user's chosen output file.
            ArcHydroOp.TransformXML(strICPRTmpFileName, sICPRGADataFullname, strICPRGATransformFile, CInt(Me.m_apProgMgr.iProgDebug), trackcancel, message, strError)
            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            ' The RAI and target directories stored in this manager reach the document file only
            ' on this success path.
            Me.m_apProgMgr.pXMLMgr.SaveNode2File(Me.m_ahdName, Me.m_configNodeName)

            Dim pOutCompleteParam As IGPParameter = CType(paramvalues.Element(3), IGPParameter)

            ' Sets the derived output at index 3 so that downstream tools see the run finished.
            pOutCompleteParam.Value.SetAsText("True")

        Catch ex As Exception
            ' Exceptions are reported as a geoprocessing error, and the completion flag is left
            ' unset.
            message.AddError(2, ex.ToString)
        Finally
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements _
                           ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factoryIn As IGPFunctionFactory
            ' The name for the full function (name of the function plus the factory Display Name).
            factoryIn = New AHGPFunctionFactory
            ' Looks up this tool by name in the function factory, using the same string as Name.
            Return CType(factoryIn.GetFunctionName("ExportToICPRGARainfallExcess"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements _
                           ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

#End Region

#Region "Help Context"
    Public ReadOnly Property HelpContext() As System.Int32 Implements _
                           ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return CInt(Me.m_helpContextID)
        End Get
    End Property
#End Region

#Region "Help File"
    Public ReadOnly Property HelpFile() As String Implements _
                           ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property
#End Region

#Region "License"
    Public Overloads Function IsLicensed() As Boolean Implements _
                           ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Reports the tool as licensed in every case, with no license check.
        Return True
    End Function

#End Region

#Region "Help Metadata"
    Public ReadOnly Property MetadataFile() As String Implements _
                           ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return Me.m_metaDataFile

        End Get
    End Property
#End Region

#Region "Function Dialog"
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements _
                           ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the tool with the default geoprocessing dialog.
            Return Nothing
        End Get
    End Property

#End Region

End Class
