' Runs as a geoprocessing tool that reads 3D line features and writes elevation-width-area results
' to an output table, with options for extrusion, slice count or slice increment, Z factor and
' overwriting. ParameterInfo builds seven parameter definitions and stores each one's position in
' an index field. UpdateParameters, Validate and Execute read values by those indexes, so the
' build order and the indexes must stay in step. ParameterInfo and Execute both find the program
' manager, configuration node name and project name either from the current map or from the
' configuration XML in the application folder. Execute pairs layer descriptions with the parameter
' values, converts the numeric options to doubles, calls
' ArcHydroOp.ElevationWidthAreaCharacterization, and can add the output table to the map.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Windows.Forms

Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE.Utils

Public Class AHElevationWidthAreaCharacterization
    Implements IGPFunction2


    ''' <summary>
    ''' Used only in Execute, to read the AddOutputsToMap setting.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass()
    ''' <summary>
    ''' Created only in ParameterInfo, but Validate and Execute call it without a null check, so
    ''' ParameterInfo must run first. Validate makes sure of this when m_parameters is still
    ''' Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2

    ''' <summary>
    ''' Validate fills this with the definitions from ParameterInfo. UpdateParameters then replaces
    ''' it with the current values array, and Execute passes whatever it holds to InternalValidate.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "ElevationWidthAreaCharacterization_archydro.xml"
    ''' <summary>
    ''' Held as Long but returned through the Integer HelpContext property, so it must stay within
    ''' Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60080205

    'Configuration and ArcHydro project names
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager is found in the map. When the XML fallback is used, it keeps
    ''' whatever value it already had.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Filled by LoadXml when the configuration is loaded from file. It is also passed back into
    ''' GetProgMgrInMap on later calls.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Each index is set in ParameterInfo to its parameter's position in the returned array, from 0
    ''' to 6. Until ParameterInfo runs, all seven are 0.
    ''' </summary>
    Private m_lineIndex As Integer
    Private m_ewaIndex As Integer
    Private m_extrusionIndex As Integer
    Private m_sliceCountIndex As Integer
    Private m_sliceIncrementIndex As Integer
    Private m_overwriteIndex As Integer
    Private m_zFactorIndex As Integer

    'Names
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must match the name FullName passes to the function factory.
            Return "ElevationWidthAreaCharacterization"  'Get the tool name
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Elevation-Width-Area Characterization"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pFullName As ESRI.ArcGIS.esriSystem.IName
            Dim pFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
            pFactory = New AHGPFunctionFactory()
            pFullName = pFactory.GetFunctionName("ElevationWidthAreaCharacterization")
            Return pFullName
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
        ' No license check is made, so the tool always reports itself as licensed.
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'Return Nothing to specify that a dialog is not used
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            'Create and setup the function parameters
            Try
                If IsNothing(m_gpUtilities) Then
                    m_gpUtilities = New GPUtilitiesClass()
                End If
                Dim pFCName As String

                ' First tries to reuse a program manager tied to the current map. On the first
                ' call m_configNodeName has not been set yet.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
                Dim poGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3

                Dim pALayer As ApLayer

                ' Falls back to loading the configuration file from the application path. LoadXml
                ' returns the node name that the later GetApLayer calls use.
                If (IsNothing(m_apProgMgr)) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pArray As ESRI.ArcGIS.esriSystem.IArray
                pArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                'line input
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                poGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' pFCName is declared above but never assigned here. Its content after this call
                ' is what the output parameter below receives as its name.
                pALayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line3D", pFCName)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pALayer, "in_line_features_3d", esriGPParameterDirection.esriGPParameterDirectionInput)
                pArray.Add(pParam)
                ' These index assignments must match the order of the pArray.Add calls. Inserting
                ' a parameter shifts every later index.
                m_lineIndex = 0

                ' ewa table output
                pALayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BndEWA", pFCName)
                poGPParam = ApConfigGP.GetGPParameterFromApLayer(pFCName, pALayer, "out_ewa_table", esriGPParameterDirection.esriGPParameterDirectionOutput)
                pArray.Add(poGPParam)
                m_ewaIndex = 1

                'extrusion
                pParam = ApConfigGP.GetGPParameterDouble(0, 0, "extrusion_value", "Extrusion (linear units)")
                pArray.Add(pParam)
                m_extrusionIndex = 2

                ' slicecount
                pParam = ApConfigGP.GetGPParameterDouble(10, 1, "slice_count", "Slice Count")
                pArray.Add(pParam)
                m_sliceCountIndex = 3

                'slice increment
                pParam = ApConfigGP.GetGPParameterDouble(10, 0, "slice_increment", "Slice Increment (linear units)", _
                                                         esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                         esriGPParameterType.esriGPParameterTypeOptional, -999, False)
                ' Starts disabled, so by default the slice count drives slicing. UpdateParameters
                ' switches which of the two is enabled, and Execute turns a disabled one into 0.
                pParam.Enabled = False
                pArray.Add(pParam)
                m_sliceIncrementIndex = 4

                'zFactor
                pParam = ApConfigGP.GetGPParameterDouble(1, 0, "zfactor", "Z Factor")
                pArray.Add(pParam)
                m_zFactorIndex = 5

                'overwrite
                pParam = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("OVERWRITE_YES", "OVERWRITE_NO"), _
                                                          False, "overwrite_ewa", "Overwrite Existing EWA Values")
                pArray.Add(pParam)
                m_overwriteIndex = 6

                ' On an exception the property falls through and returns Nothing, after the error
                ' is logged.
                Return pArray

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on success and on failure. Forcing a collection and waiting for finalizers
                ' lets the runtime wrappers around the COM objects created above be released
                ' before returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try

            ' Building the definitions also creates m_gpUtilities, which the InternalValidate call
            ' below needs.
            If (IsNothing(m_parameters)) Then m_parameters = Me.ParameterInfo
            ' After this call m_parameters refers to paramvalues, because UpdateParameters
            ' overwrites it.
            If (updateValues) Then Call UpdateParameters(paramvalues, envMgr)
            Dim Messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Call UpdateMessages(paramvalues, envMgr, Messages)
            Return Messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMessages As IGPMessages = New GPMessagesClass()
            ' An exception is turned into a single error message, so the framework gets a message
            ' set instead of a thrown error.
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try


    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try

            ' Replaces the definitions array with the current values. Every later use of
            ' m_parameters, including Execute's validation, sees this array.
            m_parameters = paramvalues

            Dim pALayer As ApLayer
            Dim pParam As IGPParameter
            ' Describes the output table's eight fields, each marked must-not-exist. The same list
            ' is built again in Execute, so a field change must be made in both places.
            Dim pApLayers As New ApLayers
            pALayer = pApLayers.Create("BndEWA", False)
            With pALayer.Fields
                Dim newField As ApField
                newField = .Create("FEATUREID", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(newField, newField.TagName)
                newField = .Create("BOTTOMELEV", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(newField, newField.TagName)
                newField = .Create("TOPELEV", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(newField, newField.TagName)
                newField = .Create("SLCELEV", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(newField, newField.TagName)
                newField = .Create("SLCWIDTH", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(newField, newField.TagName)
                newField = .Create("SLCAREA", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(newField, newField.TagName)
                newField = .Create("CUMAREA", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(newField, newField.TagName)
                newField = .Create("SLCPERIMETER", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(newField, newField.TagName)
            End With
            pApLayers.Add(pALayer, pALayer.TagName)

            'Update the output EWA table fields (if the output is not empty)
            pParam = paramvalues.Element(m_ewaIndex)
            ' The output schema is refreshed only once the user has named an output table.
            If Not (m_gpUtilities.UnpackGPValue(pParam).IsEmpty()) Then

                pALayer = pApLayers.GetApLayerByTagName("BndEWA")

                Dim pApLayerOutput As ApLayer
                ' Only the tag name of the description built above is used. The field list pushed
                ' into the output parameter comes from the configured BndEWA layer.
                pApLayerOutput = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pALayer.TagName, "")
                ApConfigGP.UpdateGPParameterWithFields(pParam, pApLayerOutput)
            End If

            'update slice options
            Dim pSliceCount As IGPParameterEdit3
            Dim pSliceCountVal As IGPValue
            Dim pSliceIncrement As IGPParameterEdit3
            Dim pSliceIncrementVal As IGPValue
            pSliceCount = CType(paramvalues.Element(m_sliceCountIndex), IGPParameterEdit3)
            pSliceCountVal = m_gpUtilities.UnpackGPValue(pSliceCount)
            pSliceIncrement = CType(paramvalues.Element(m_sliceIncrementIndex), IGPParameterEdit3)
            pSliceIncrementVal = m_gpUtilities.UnpackGPValue(pSliceIncrement)


            ' Exactly one of count and increment is meant to be active. If the count is empty or
            ' its text is exactly "0", it is reset to 10 and disabled, and the increment is
            ' enabled. Otherwise an empty or "0" increment is reset to 10 and disabled, and the
            ' count is enabled. When both are nonzero, nothing changes. For example, typing 0 as
            ' the count leaves count text 10 but disabled, so Execute uses a count of 0 and the
            ' increment value.
            If (pSliceCountVal.IsEmpty() Or pSliceCountVal.GetAsText() = "0") Then
                pSliceCountVal.SetAsText("10")
                m_gpUtilities.PackGPValue(pSliceCountVal, pSliceCount)
                pSliceCount.Enabled = False
                pSliceIncrement.Enabled = True
            ElseIf (pSliceIncrementVal.IsEmpty() Or pSliceIncrementVal.GetAsText() = "0") Then
                pSliceIncrementVal.SetAsText("10")
                m_gpUtilities.PackGPValue(pSliceIncrementVal, pSliceIncrement)
                pSliceIncrement.Enabled = False
                pSliceCount.Enabled = True
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim pMsg As IGPMessage
            ' Treats the message collection as a single message. The IsError result is discarded,
            ' so this method adds no messages, and a failed cast is only logged.
            pMsg = Messages
            pMsg.IsError()

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try

    End Sub


    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try

            Dim resultCode As Integer = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity

            ' Repeats the ParameterInfo lookup, so the configuration node and project name reflect
            ' the map at run time.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (IsNothing(m_apProgMgr)) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim progDebugLevel As Integer = ApConfigBasic.ProgDebugLevel
            Dim pLineParam As IGPParameter
            Dim pLineValue As IGPValue
            Dim pEWAParam As IGPParameter
            Dim pEWAValue As IGPValue

            'input parameters
            pLineParam = paramvalues.Element(m_lineIndex)
            pLineValue = m_gpUtilities.UnpackGPValue(pLineParam)

            pEWAParam = paramvalues.Element(m_ewaIndex)
            pEWAValue = m_gpUtilities.UnpackGPValue(pEWAParam)

            'extrusion
            Dim pExtrusionParam As IGPParameter
            Dim pExtrusionValue As IGPValue
            pExtrusionParam = paramvalues.Element(m_extrusionIndex)
            pExtrusionValue = m_gpUtilities.UnpackGPValue(pExtrusionParam)

            Dim pSliceCountParam As IGPParameter
            Dim pSliceCountValue As IGPValue
            pSliceCountParam = paramvalues.Element(m_sliceCountIndex)
            pSliceCountValue = m_gpUtilities.UnpackGPValue(pSliceCountParam)

            Dim pSliceIncrementParam As IGPParameter
            Dim pSliceIncrementValue As IGPValue
            pSliceIncrementParam = paramvalues.Element(m_sliceIncrementIndex)
            pSliceIncrementValue = m_gpUtilities.UnpackGPValue(pSliceIncrementParam)

            Dim pZFactorParam As IGPParameter
            Dim pZFactorValue As IGPValue
            pZFactorParam = paramvalues.Element(m_zFactorIndex)
            pZFactorValue = m_gpUtilities.UnpackGPValue(pZFactorParam)

            Dim pOverwrite As IGPParameter
            Dim pOverwriteValue As IGPValue
            pOverwrite = paramvalues.Element(m_overwriteIndex)
            pOverwriteValue = m_gpUtilities.UnpackGPValue(pOverwrite)

            ' Maps each layer tag to its parameter value. GetApLayersByGPValueCollection pairs
            ' each description in pApLayers with the dataset stored under the same tag.
            ' Hashtable.Add throws on a duplicate key, so the tags must stay distinct.
            Dim pAoColl As Hashtable = New Hashtable
            Dim pApLayers As New ApLayers(), pTmpLayer As ApLayer, pFld As ApField
            pTmpLayer = pApLayers.Create("Line3D", True)
            With pTmpLayer.Fields
                pFld = .Create("HYDROID")
                .Add(pFld, pFld.TagName)
            End With
            pApLayers.Add(pTmpLayer, pTmpLayer.TagName)
            pAoColl.Add(pTmpLayer.TagName, pLineValue)

            ' The output is described as a polygon layer, with the same eight fields used in
            ' UpdateParameters.
            pTmpLayer = pApLayers.Create("BndEWA", False, ApLayer.ApLayerType.stPolygonLayer)
            With pTmpLayer.Fields
                pFld = .Create("FEATUREID", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(pFld, pFld.TagName)
                pFld = .Create("BOTTOMELEV", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(pFld, pFld.TagName)
                pFld = .Create("TOPELEV", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(pFld, pFld.TagName)
                pFld = .Create("SLCELEV", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(pFld, pFld.TagName)
                pFld = .Create("SLCWIDTH", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(pFld, pFld.TagName)
                pFld = .Create("SLCAREA", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(pFld, pFld.TagName)
                pFld = .Create("CUMAREA", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(pFld, pFld.TagName)
                pFld = .Create("SLCPERIMETER", ApField.ApFieldMustExist.stField_Must_Not_Exist)
                .Add(pFld, pFld.TagName)
            End With
            pApLayers.Add(pTmpLayer, pTmpLayer.TagName)
            pAoColl.Add(pTmpLayer.TagName, pEWAValue)

            Dim pApLayersColl As ApLayers
            Dim errMsg As String
            ' errMsg is Nothing on entry. In Visual Basic, Nothing compares equal to "", so the
            ' run stops only if the call sets a non-empty message.
            pApLayersColl = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pAoColl, errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            Dim bOverwrite As Boolean
            ' Only the exact text "true" turns overwrite on. An empty value or any other text
            ' leaves it False.
            If pOverwriteValue.IsEmpty Then
                bOverwrite = False
            ElseIf (pOverwriteValue.GetAsText = "true") Then
                bOverwrite = True
            Else
                bOverwrite = False
            End If

            Dim dSliceCount As Double
            ' The Enabled state set by UpdateParameters selects the mode, and a disabled option is
            ' passed as 0. For example, count enabled at 5 with increment disabled gives
            ' dSliceCount 5 and dSliceIncrement 0. Text that CDbl cannot convert throws and is
            ' reported by the handler at the end.
            If (pSliceCountParam.Enabled) Then
                If (pSliceCountValue.IsEmpty) Then
                    dSliceCount = 10
                Else
                    dSliceCount = CDbl(pSliceCountValue.GetAsText)
                End If
            Else
                dSliceCount = 0
            End If

            Dim dSliceIncrement As Double
            If (pSliceIncrementParam.Enabled) Then
                If (pSliceIncrementValue.IsEmpty) Then
                    dSliceIncrement = 10
                Else
                    dSliceIncrement = CDbl(pSliceIncrementValue.GetAsText)
                End If
            Else
                dSliceIncrement = 0
            End If

            Dim dZFactor As Double
            ' An empty Z factor defaults to 1, so elevations are used unscaled.
            If (pZFactorValue.IsEmpty) Then
                dZFactor = 1
            Else
                dZFactor = CDbl(pZFactorValue.GetAsText)
            End If

            Dim dExtrusion As Double
            If (pExtrusionValue.IsEmpty) Then
                dExtrusion = 0
            Else
                dExtrusion = CDbl(pExtrusionValue.GetAsText)
            End If

            ' errMsg is passed again and checked afterwards in the same way. The tool reports the
            ' failure and stops without trying to add outputs.
            ArcHydroOp.ElevationWidthAreaCharacterization(pApLayersColl, ApConfigBasic.ProgDebugLevel, trackcancel, message, errMsg, dSliceCount, _
                dSliceIncrement, dZFactor, dExtrusion, bOverwrite)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If


            ' Adds the output only when the utilities allow adding to the map and the
            ' geoprocessor's AddOutputsToMap setting is on. The value is rebuilt as a table view
            ' from the output's full path and packed into the output parameter. It is added to the
            ' map under the layer's name, and the parameter text is then set to that same path.
            If (m_gpUtilities.CanAddToMap) Then
                If ((CType(m_geoProcessor, IGeoProcessor)).AddOutputsToMap) Then
                    pTmpLayer = pApLayersColl.GetApLayerByTagName("BndEWA")
                    pEWAValue = m_gpUtilities.CreateParameterValue(pTmpLayer.FullDataPathFC, New GPTableViewTypeClass(), _
                    esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pEWAValue, pEWAParam)
                    m_gpUtilities.AddToMap(pEWAValue, pTmpLayer.Name, False, Nothing)
                    pEWAParam.Value.SetAsText(pTmpLayer.FullDataPathFC)
                End If
            End If

        Catch ex As Exception
            ' Any failure, including conversion errors, is logged and reported as an error message
            ' instead of being rethrown.
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        End Try
    End Sub

End Class
