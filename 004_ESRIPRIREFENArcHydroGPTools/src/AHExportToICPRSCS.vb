' Defines a geoprocessing tool that takes subwatershed features and a folder of Green and Ampt RAI
' files and writes an ICPR XML export. ParameterInfo reads the Arc Hydro configuration and builds
' four positional parameters: the subwatershed layer, the RAI folder, the output XML path and a
' derived completion flag. Validate caches that list in m_parameters and checks it through
' m_gpUtilities, which is created only in ParameterInfo, so ParameterInfo must run before Validate
' or Execute. Execute re-resolves the configuration, copies the RAI files next to the output,
' exports geodatabase content to an intermediate XML file and transforms it with an XSL file into
' the chosen output. The configuration fields m_apProgMgr, m_configNodeName and m_ahProjName are
' shared by ParameterInfo and Execute, and Execute sets all three again.
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUtils
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI

Imports System.IO

Public Class AHExportToICPRSCS
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Metadata file name that MetadataFile returns unchanged.
    ''' </summary>
    Private m_metaDataFile As String = "ExportToICPRGARainfallExcess_archydro.xml"

    ''' <summary>
    ''' Held as Long but narrowed with CInt in HelpContext, so it must stay within Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60060206
    ''' <summary>
    ''' Created lazily in ParameterInfo, then used by Validate and Execute for InternalValidate and
    ''' for packing and unpacking values.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2

    ''' <summary>
    ''' First filled from ParameterInfo in Validate, then replaced by the caller's array whenever
    ''' UpdateParameters runs.
    ''' </summary>
    Private m_parameters As IArray

    Private m_geoProcessor As GeoProcessor

    ''' <summary>
    ''' Full path of the tool configuration file, set only when it has to be loaded from disk.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name, set only when a program manager is found in the current map; it is used in
    ''' the default output file name.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Configuration node; this class assigns it only from LoadXml, and it is passed to every
    ''' configuration lookup and parameter read or write.
    ''' </summary>
    Private m_configNodeName As String


    Public Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub

    ''' <summary>
    ''' COM identifiers for the class, its interface and its events.
    ''' </summary>
    Public Const ClassId As String = "5fb33b9f-5c9a-4fb9-b254-a95aa8006da0"
    Public Const InterfaceId As String = "86a8314d-8f74-4ac8-8679-03657d2399a2"
    Public Const EventsId As String = "62a05d53-7d8b-46cc-9d13-12e14ac1e51b"

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Internal tool name; FullName asks the function factory for this same string, so the
            ' two must match.
            Return "ExportToICPRGARainfallExcess"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Export to ICPR Green and Ampt Rainfall Excess"
        End Get
    End Property

    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Created once and reused by later Validate and Execute calls on this instance.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

                'get arc hydro tool data
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' When the current map has no program manager, the configuration is loaded from
                ' ArcHydroTools.xml in the application folder; otherwise only the project name is
                ' read from the map.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim paramList As New ESRI.ArcGIS.esriSystem.Array

                'input subwatershed features
                Dim pParameter, pParameter2 As IGPParameterEdit3
                pParameter = New GPParameterClass
                pParameter2 = New GPParameterClass

                'input vector features
                Dim tmpApLayer As ApFramework.ApLayer
                Dim tmpStr As String
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", tmpStr, True, ApLayer.ApLayerType.apUndefined, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apNo, ApLayer.ApHas.apNo, Nothing)

                ' Added first, so it becomes element 0, which Execute reads as the subwatershed
                ' features; the order of the Add calls fixes every index that Execute uses.
                pParameter = ApConfigGP.GetGPParameterFromApLayer("", tmpApLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                paramList.Add(pParameter)


                ' The default folder comes from the stored RAIDirectory value, and Execute writes
                ' the chosen folder back, so the last folder used becomes the next default.
                pParameter = ApConfigGP.GetGPParameterFolder(m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectory", "", ""), "rai_path", "RAI Path - Green and Ampt Excess Rain", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramList.Add(pParameter)

                'output xml 
                Dim defaultStr As String
                ' Builds the default output path from the raster location and the project name;
                ' for example, location C:\Data and project Proj1 give
                ' C:\Data\Proj1_ExportICPRGAExcess.xml.
                defaultStr = m_apProgMgr.GetRasterLocation(m_configNodeName, "") & "\" & m_ahProjName & "_ExportICPRGAExcess.xml"

                Dim fileFilter As ESRI.ArcGIS.Geodatabase.IGPFileDomain
                fileFilter = New GPFileDomainClass
                ' Limits the output file chooser to the xml extension.
                fileFilter.AddType("xml")

                pParameter2 = ApConfigGP.GetGPParameterFile(fileFilter, defaultStr, "icprexport_xmlpath", "Export Location for ICPR XML - Green and Ampt Excess Rain", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramList.Add(pParameter2)

                ' Derived output flag at index 3; Execute sets it to True only after every export
                ' step succeeds.
                pParameter2 = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                paramList.Add(pParameter2)

                Return paramList

            Catch ex As Exception
                ' Any failure while building parameters is logged and Nothing is returned in place
                ' of a parameter list.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
                Return Nothing
            Finally
                ' Forces a garbage collection and runs pending finalizers after every call,
                ' whether it succeeded or failed.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds m_parameters on first use. If an exception occurs it is logged and the function
    ''' returns it as an error message.
    ''' </summary>
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            ' When updateValues is set, UpdateParameters replaces m_parameters with paramvalues,
            ' so the validation below runs against the caller's array rather than the
            ' ParameterInfo list.
            If updateValues Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If

            Dim pMsgsTmp As ESRI.ArcGIS.Geodatabase.IGPMessages
            ' The messages come from the library's internal validation; they are passed through
            ' UpdateMessages and then returned to the caller.
            pMsgsTmp = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Me.UpdateMessages(paramvalues, envMgr, pMsgsTmp)
            Return pMsgsTmp

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            ' Error code 2 is the code used for every error this class reports.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim pMsgs As ESRI.ArcGIS.Geodatabase.IGPMessages
            ' Validates without updating values; only the first message is checked below.
            pMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim doExit As Boolean
            Dim tmpApLayer As ApFramework.ApLayer
            ' An error in the first message is treated as a missing subwatershed input: element 0
            ' is refilled from the configured Subwatershed layer, and validation then runs again.
            If pMsgs.GetMessage(0).IsError Then
                'unpack input subwatershed features
                Dim pGPParam As IGPParameter
                pGPParam = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(pGPParam)

                Dim tmpStr As String

                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", tmpStr, True, ApLayer.ApLayerType.apUndefined, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apNo, ApLayer.ApHas.apNo, Nothing)
                Dim pGPValue As IGPValue = ApConfigGP.GPValueFromApLayer(tmpStr, tmpApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pGPParam)

                doExit = True
            End If

            ' Revalidates only when element 0 was repacked, so the next check sees the fallback
            ' value.
            If doExit Then
                pMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' Resets the flag so the exit decision depends only on the result after the fallback.
            doExit = False


            ' If the first message is still an error, the tool stops before touching any files.
            If pMsgs.GetMessage(0).IsError Then
                message.AddError(2, "in_subwatershed_features not defined properly.")
                doExit = True
            End If

            If doExit Then
                Return
            End If

            Dim pGPParam3 As IGPParameter
            pGPParam3 = paramvalues.Element(0)
            Dim pGPValuesubwatersheds As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam3)

            ' Re-resolves the program manager because the map or configuration may have changed
            ' since ParameterInfo ran; on the fallback path m_ahProjName keeps its earlier value.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' Maps a layer tag name to the user's GP value, so GetApLayersByGPValueCollection
            ' binds the Subwatershed template to the chosen features.
            Dim vectorFieldsTable As New Hashtable
            Dim tmpApLayers As ApFramework.ApLayers
            tmpApLayers = New ApFramework.ApLayers
            tmpApLayer = tmpApLayers.Create("Subwatershed", True)
            With tmpApLayer.Fields
                Dim vectorField As ApFramework.ApField
                ' HYDROID and NAME are both marked must-exist, so input that lacks either field is
                ' rejected.
                vectorField = .Create("HYDROID", ApField.ApFieldMustExist.apFieldMustExistYes)
                .Add(vectorField, vectorField.TagName)

                vectorField = .Create("NAME", ApField.ApFieldMustExist.apFieldMustExistYes)
                .Add(vectorField, vectorField.TagName)


            End With
            tmpApLayers.Add(tmpApLayer, tmpApLayer.TagName)
            vectorFieldsTable.Add(tmpApLayer.TagName, pGPValuesubwatersheds)

            Dim errMsg As String
            ' Problems come back as a non-empty errMsg, not as exceptions.
            ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, tmpApLayers, vectorFieldsTable, errMsg, Nothing, "", False)

            If errMsg <> "" Then
                message.AddError(2, errMsg)
                ' Exit Try skips the rest of the export, including setting the completion flag, so
                ' out_complete stays unset on failure.
                Exit Try
            End If
            Dim pGPParam2 As IGPParameter
            pGPParam2 = paramvalues.Element(1)

            Dim pGPValue2 As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam2)
            Dim raiFolder As String = pGPValue2.GetAsText

            ' Saves the chosen RAI folder into the configuration, which makes it the default the
            ' next time ParameterInfo runs.
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectory", raiFolder, "")

            Dim pGPParam4 As IGPParameter
            pGPParam4 = paramvalues.Element(2)

            Dim pGPValue4 As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam4)
            ' Only the directory of the output file is used as targetFolder; for example,
            ' C:\Out\run.xml gives C:\Out, the RAI copy goes to C:\Out\RAI and the intermediate
            ' file goes to C:\Out\GIS2ICPRTmpFileGAExcess.xml.
            Dim tmpFile2 As New FileInfo(pGPValue4.GetAsText)
            Dim targetFolder As String = tmpFile2.DirectoryName

            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "XMLTargetDirectory", targetFolder, "")

            'copy over RAI files
            If Directory.Exists(raiFolder) Then
                Dim targetRAI As String = targetFolder & "\RAI"
                message.AddMessage("Copying RAI files to output location " & targetRAI & "...")
                If (Not Directory.Exists(targetRAI)) Then Directory.CreateDirectory(targetRAI)
                ' Copies from the source folder into the RAI subfolder, passing rai as the file
                ' type.
                ApConfigGP.CopyFiles(raiFolder, targetRAI, "rai")
            End If

            'targetFolder=target folder for control file and xml file
            Dim tmpFileName2 As String
            Dim tmpICPRControlFileName2 As String
            ' The intermediate file always has this fixed name inside targetFolder.
            tmpFileName2 = "GIS2ICPRTmpFileGAExcess.xml"

            ' The control file name is a configuration value that is resolved against the
            ' application folder.
            tmpICPRControlFileName2 = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "ICPRExportControlGAExcess", "", "")
            tmpICPRControlFileName2 = ApConfig.AppPath & tmpICPRControlFileName2

            message.AddMessage("Exporting to XML...")
            ' Uses the map's program manager from ApConfigGP.ApProgMgrInMap rather than
            ' m_apProgMgr, and receives failures through errMsg.
            ArcHydroOp.ExportGDBToXML(ApConfigGP.ApProgMgrInMap, targetFolder, tmpFileName2, tmpICPRControlFileName2, m_configNodeName, m_ahProjName, ApConfigBasic.ProgDebugLevel, trackcancel, message, errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Try
            End If
            ' Turns the bare file name into a full path, because TransformXML needs the actual
            ' location of the intermediate file.
            tmpFileName2 = targetFolder & "\" & tmpFileName2

            Dim xslFileName2 As String
            Dim xmlFileName2 As String = tmpFile2.FullName

            ' The XSL stylesheet name also comes from configuration and is resolved against the
            ' application folder.
            xslFileName2 = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "GWIS2ICPRXMLGAExcess", "", "")
            xslFileName2 = ApConfig.AppPath & xslFileName2
            message.AddMessage("Transforming XML...")
            ' Reads the intermediate XML, applies the stylesheet and writes the result to the file
            ' the user chose.
            ArcHydroOp.TransformXML(ApConfigGP.ApProgMgrInMap, tmpFileName2, xmlFileName2, xslFileName2, ApConfigBasic.ProgDebugLevel, trackcancel, message, errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Try
            End If

            ' Sets the derived flag only after export and transform have both succeeded.
            pGPParam4 = paramvalues.Element(3)
            pGPParam4.Value.SetAsText("True")

        Catch ex As Exception
            ' Any unexpected exception is reported as an error carrying the full exception text,
            ' and the flag is left unset.
            message.AddError(2, ex.ToString)

        End Try

    End Sub

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pFuncFact As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
            ' Builds a factory and asks it for the function name registered under the same string
            ' that Name returns.
            pFuncFact = New AHGPFunctionFactory
            Return pFuncFact.GetFunctionName("ExportToICPRGARainfallExcess")
        End Get
    End Property
    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property
    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    ''' <summary>
    ''' No license check; the tool always reports that it is available.
    ''' </summary>
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function
    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' No custom dialog class is supplied.
            Return Nothing
        End Get
    End Property

    'DialogCLSID method for IGPFunction (GP produces an error if it is not implemented)
    ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    'DisplayName method for IGPFunction (GP produces an error if it is not implemented)
    ReadOnly Property DisplayName1() As String
        Get
        End Get
    End Property

    'Execute method for IGPFunction (GP produces an error if it is not implemented)
    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    'FullName method for IGPFunction (GP produces an error if it is not implemented)
    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property

    'GetRenderer method for IGPFunction (GP produces an error if it is not implemented)
    Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

    'HelpContext method for IGPFunction (GP produces an error if it is not implemented)
    ReadOnly Property HelpContext1() As Integer
        Get
        End Get
    End Property

    'HelpFile method for IGPFunction (GP produces an error if it is not implemented)
    ReadOnly Property HelpFile1() As String
        Get
        End Get
    End Property

    'IsLicensed method for IGPFunction (GP produces an error if it is not implemented)
    Function IsLicensed1() As Boolean

    End Function

    'MetadataFile method for IGPFunction (GP produces an error if it is not implemented)
    ReadOnly Property MetadataFile1() As String
        Get
        End Get
    End Property

    'Name method for IGPFunction (GP produces an error if it is not implemented)
    ReadOnly Property Name1() As String
        Get
        End Get
    End Property

    'ParameterInfo method for IGPFunction (GP produces an error if it is not implemented)
    ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
        End Get
    End Property

    'UpdateMessages method for IGPFunction (GP produces an error if it is not implemented)
    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            'we already validate input data in validate function, we don't need to check it here again

            If Messages.IsError() Then
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    'UpdateParameters method for IGPFunction (GP produces an error if it is not implemented)
    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Replaces the cached parameter list with the caller's values; later InternalValidate
            ' calls in Validate and Execute check against this array.
            m_parameters = paramvalues
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    'Validate method for IGPFunction (GP produces an error if it is not implemented)
    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
    End Function


End Class
