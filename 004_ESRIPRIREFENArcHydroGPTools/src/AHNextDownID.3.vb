' Runs the Arc Hydro FindNextDownID operation on a line feature class. It passes that operation
' the configured FromNode, ToNode, HydroID and NextDownID field names and a companion table named
' after the layer with an _FS suffix. Field names and the layer definition come from an Arc Hydro
' configuration document, located through the ahdocument and ahprojectname environment values.
' ParameterInfo loads that configuration into instance fields that Validate and Execute reuse, so
' it must run first; Validate calls it when the parameter cache is empty. Execute reloads the
' configuration, records the input layer in it, and saves it back only after the operation
' succeeds.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase

<ComClass(AHNextDownID.ClassId, AHNextDownID.InterfaceId, AHNextDownID.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHNextDownID")> _
Public Class AHNextDownID
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    ''' <summary>
    ''' These GUIDs feed the ComClass attribute above, so changing any of them changes the COM
    ''' identity registered for the class.
    ''' </summary>
    Public Const ClassId As String = "63f58d55-5a8a-4806-a7d4-fc71f2f48173"
    Public Const InterfaceId As String = "62b193e6-7e54-4b4f-94ad-009946d133c9"
    Public Const EventsId As String = "66024dfc-59bb-475b-bd19-b0b1c2f4270b"
#Region "Properties and variables"
    '
    Private m_app As IApplication
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities
    '
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_gpParamInFC As ApFramework9.ApField
    Private m_gpParamInTable As ApFramework9.ApField
    Private m_gpParamOutTable As ApFramework9.ApField
    Private m_gpParamOutFC As ApFramework9.ApField
    Private m_IDUField As String
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
    Private m_ScriptFileName As String
    Private m_app1 As ESRI.ArcGIS.Framework.IApplication
    '
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_configNodeName As String
    Private m_apGDB As String
    Private m_metaDataFile As String
    ''' <summary>
    ''' Stored as Long but returned through the Integer HelpContext property; 60020002 fits within
    ''' the Integer range.
    ''' </summary>
    Private m_helpContextID As Long
    ''' <summary>
    ''' Cached parameter definitions, filled lazily by Validate from ParameterInfo and then reused
    ''' by Execute for InternalValidate.
    ''' </summary>
    Private m_parameters As IArray
#End Region
#Region "Constructor"
    Public Sub New()
        m_metaDataFile = "FindNextDownstreamLine_archydro.xml"
        m_helpContextID = 60020002
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    End Sub
#End Region
#Region "IGPFunction Members"

    ''' <summary>
    ''' Must equal the string that FullName passes to the function factory, since both identify this
    ''' tool.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "FindNextDownstreamLine"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Find Next Downstream Line"
        End Get
    End Property


    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

            Try

                ' m_gpUtilities is created only here, so Validate and Execute can use it only
                ' after this property has run.
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities()
                m_ahdName = CType(m_geoProcessor.GetEnvironmentValue("ahdocument"), String)
                m_ahProjName = CType(m_geoProcessor.GetEnvironmentValue("ahprojectname"), String)
                ' The return value replaces the environment value, so the document actually loaded
                ' is the path CheckAndCreateAHD hands back.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

                m_apProgMgr = New ApFramework9.ApProgWorkMgr()
                ' LoadXml returns the configuration node name, which every later GetApLayer and
                ' UpdateApLayerNode call uses to address this document's settings.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Dim aGPParamArray As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pAHLayer As ApFramework9.ApLayer
                Dim sErrorString As String
                Dim pGPParam As IGPParameterEdit

                ' The configured "Line" layer supplies the input parameter's default and schema;
                ' any lookup problem goes into sErrorString, which is not checked here.
                pAHLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", sErrorString)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pAHLayer, "in_line_features", _
                                                          esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                          esriGPParameterType.esriGPParameterTypeRequired)
                aGPParamArray.Add(pGPParam)

                Dim pGPParamsOutFC As IGPParameterEdit
                ' The second parameter is a derived output, so the user never supplies it;
                ' Validate copies the input's description into it.
                pGPParamsOutFC = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                aGPParamArray.Add(pGPParamsOutFC)


                Return aGPParamArray

            Catch ex As Exception
                ' On any failure the property returns Nothing instead of throwing.
                ParameterInfo = Nothing
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' Any exception makes Validate return a single error message with the exception text.
        Try
            Dim bErrors As Boolean
            Dim pAHLayer As ApFramework9.ApLayer
            Dim pGPmsg As ESRI.ArcGIS.Geodatabase.IGPMessage
            Dim pOutValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim sErrorString As String

            ' The definitions are cached once, and later calls reuse the same array along with the
            ' configuration loaded by that first ParameterInfo call.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            Dim msgs As IGPMessages
            msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Only the first message is examined; an error there is taken to mean the input
            ' parameter is unusable, which triggers the fallback below.
            pGPmsg = msgs.GetMessage(0)
            If pGPmsg.IsError() Then
                Dim pParameter As Geoprocessing.IGPParameter
                pParameter = paramvalues.Element(0)


                Dim p_gpValue As ESRI.ArcGIS.Geodatabase.IGPValue
                p_gpValue = m_gpUtilities.UnpackGPValue(pParameter)
                pAHLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", sErrorString)

                ' The fallback replaces the user's input with a value built from the configured
                ' Line layer, and validation is then rerun so the returned messages describe the
                ' substituted value.
                pOutValue = ApConfigGP.GPValueFromApLayer(sErrorString, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pOutValue, pParameter)
                bErrors = True

            End If

            If (bErrors) Then
                msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            'test nextdonstream field exists in output table
            If CType(msgs.MaxSeverity, Integer) < 2 Then
                Dim pInputParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim p_gpValue1 As ESRI.ArcGIS.Geodatabase.IGPValue
                Dim p_gpValue2 As ESRI.ArcGIS.Geodatabase.IGPValue
                pInputParam = paramvalues.Element(0)
                p_gpValue1 = m_gpUtilities.UnpackGPValue(pInputParam)

                Dim pClone As ESRI.ArcGIS.esriSystem.IClone
                ' The schema change is made on a clone of the input value, and the clone is packed
                ' back in place of the original.
                pClone = p_gpValue1
                p_gpValue2 = pClone.Clone()

                pAHLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", sErrorString)
                Dim pNextDownIDField As ApFramework9.ApField

                ' The NextDownID column name comes from the configuration tag, so a renamed field
                ' in the document is respected.
                pNextDownIDField = pAHLayer.Fields.GetApFieldByTagName("NextDownID")
                Dim pTable As ESRI.ArcGIS.Geodatabase.IDETable

                pTable = m_gpUtilities.DecodeDETable(p_gpValue2)
                If Not pTable Is Nothing Then
                    Dim pfield As ESRI.ArcGIS.Geodatabase.IField
                    pfield = m_gpUtilities.FindField(p_gpValue2, pNextDownIDField.Name)
                    ' If the input lacks the field, a field with the configured name and type is
                    ' added to the table description held in the value; Execute creates the real
                    ' field.
                    If pfield Is Nothing Then
                        'create the field
                        Dim pTableFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
                        pTableFieldsEdit = pTable.Fields()
                        Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit
                        pFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                        pFieldEdit.Name_2 = pNextDownIDField.Name
                        pFieldEdit.Type_2 = pNextDownIDField.FieldType
                        pTableFieldsEdit.AddField(pFieldEdit)
                        pTable.Fields() = pTableFieldsEdit

                    End If

                    ' Packing happens first so that the output copy below is taken from an input
                    ' description that now includes NextDownID.
                    m_gpUtilities.PackGPValue(p_gpValue2, pInputParam)
                    pInputParam = paramvalues.Element(0)
                    Dim pOutputParam As Geoprocessing.IGPParameter
                    pOutputParam = paramvalues.Element(1)
                    ApConfigGP.UpdateOutputDETableWithInput(pInputParam, pOutputParam)
                End If

            End If

            Return msgs
        Catch ex As Exception
            ' Any exception turns into a single error message that carries only the exception's
            ' message text.
            Dim pErrMsgs As IGPMessages = New GPMessages
            pErrMsgs.AddError(2, ex.Message)
            Validate = pErrMsgs
        End Try

    End Function
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try

            Dim msgs As IGPMessages
            ' m_gpUtilities and m_parameters are not set in Execute, so it depends on
            ' ParameterInfo and Validate having already run on this instance.
            msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)


            Dim bErrors As Boolean
            If msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bErrors = True
            End If

            Dim pGPmsg As ESRI.ArcGIS.Geodatabase.IGPMessage
            pGPmsg = msgs.GetMessage(0)
            ' This is the same fallback as in Validate: an error in the first message swaps in the
            ' configured Line layer, and validation is repeated.
            If pGPmsg.IsError() Then
                Dim p_gpParamIn As Geoprocessing.IGPParameter
                p_gpParamIn = paramvalues.Element(0)
                Dim p_gpValueIn As ESRI.ArcGIS.Geodatabase.IGPValue
                p_gpValueIn = m_gpUtilities.UnpackGPValue(p_gpParamIn)

                Dim pOutValue As ESRI.ArcGIS.Geodatabase.IGPValue

                Dim pInLayer As ApFramework9.ApLayer
                Dim sInErrorString As String
                pInLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", sInErrorString)
                pOutValue = ApConfigGP.GPValueFromApLayer(sInErrorString, pInLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pOutValue, p_gpParamIn)
                bErrors = True
            End If

            If (bErrors) Then
                msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            Dim pAHLayer As ApFramework9.ApLayer

            'check to see feature layer is defined correctly
            bErrors = False
            pGPmsg = msgs.GetMessage(0)
            If pGPmsg.IsError() Then
                message.AddError(2, "in_line_features not defined properly.")
                bErrors = True

            End If
            If bErrors Then Exit Sub

            Dim p_gpParamIn1 As Geoprocessing.IGPParameter
            p_gpParamIn1 = paramvalues.Element(0)

            Dim p_gpValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
            p_gpValue = m_gpUtilities.UnpackGPValue(p_gpParamIn1)
            ' DecodeFeatureLayer fills pFeatureClass through its ByRef argument, and every field
            ' lookup below runs against that class.
            m_gpUtilities.DecodeFeatureLayer(p_gpValue, pFeatureClass, Nothing)

            ' The configuration is reloaded into a fresh manager, so the updates and the final
            ' save below act on the document's current contents.
            m_ahdName = CType(m_geoProcessor.GetEnvironmentValue("ahdocument"), String)
            m_ahProjName = CType(m_geoProcessor.GetEnvironmentValue("ahprojectname"), String)
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
            m_apProgMgr = New ApFramework9.ApProgWorkMgr()
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Dim sPath As String = m_apProgMgr.GetVectorLocation(m_configNodeName, m_ahProjName)

            pAHLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", sPath)
            Dim sIDUName As String
            'this function gets name of layer in arcmap (input data name may be a different datatype for the path.
            Dim sIDUPath As String

            Dim sErrorString As String
            ' The input's real name and path are written both to the in-memory layer and to its
            ' configuration node, so the later save records which data the tool ran on.
            ApConfigGP.GetInputDataPathAndNameFromGPValue(p_gpValue, sIDUPath, sIDUName)
            ApConfigGP.UpdateApLayer(m_apProgMgr, pAHLayer, _
                                       sIDUName, sIDUName, sIDUPath, "")
            ApConfigGP.UpdateApLayerNode(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", _
                sIDUName, sIDUName, sIDUPath, "")

            Dim pGPParamFromNodeField As ApFramework9.ApField
            pGPParamFromNodeField = pAHLayer.Fields.GetApFieldByTagName("FromNode")
            Dim lFromNodePosition As Long
            ' FindField returns -1 for an absent column; these positions are only compared with
            ' that sentinel.
            lFromNodePosition = pFeatureClass.FindField(pGPParamFromNodeField.Name)


            Dim pGPParamToNodeField As ApFramework9.ApField
            pGPParamToNodeField = pAHLayer.Fields.GetApFieldByTagName("ToNode")
            Dim lToNodePosition As Long
            lToNodePosition = pFeatureClass.FindField(pGPParamToNodeField.Name)

            Dim pGPParamHydroIDField As ApFramework9.ApField
            pGPParamHydroIDField = pAHLayer.Fields.GetApFieldByTagName("HydroID")
            Dim lHydroIDPosition As Long
            lHydroIDPosition = pFeatureClass.FindField(pGPParamHydroIDField.Name)

            'FeatureID does not have to exist
            Dim pGPParamFeatureIDField As ApFramework9.ApField
            ' This field is looked up in the configuration but never checked against the feature
            ' class.
            pGPParamFeatureIDField = pAHLayer.Fields.GetApFieldByTagName("FeatureID")


            Dim pGPParamNextDownField As ApFramework9.ApField
            pGPParamNextDownField = pAHLayer.Fields.GetApFieldByTagName("NextDownID")

            Dim lNextDOwnIDpos As Long
            lNextDOwnIDpos = pFeatureClass.FindField(pGPParamNextDownField.Name)

            ' All three required-field checks run before the method exits, so a class missing both
            ' FromNode and HydroID reports both errors together.
            If lFromNodePosition = -1 Then
                message.AddError(2, pGPParamFromNodeField.Name & " field missing")
                bErrors = True
            End If

            If lToNodePosition = -1 Then
                message.AddError(2, pGPParamToNodeField.Name & " field missing")
                bErrors = True
            End If

            If lHydroIDPosition = -1 Then
                message.AddError(2, pGPParamHydroIDField.Name & " field missing")
                bErrors = True
            End If

            If bErrors Then Exit Sub

            ' A missing NextDownID is the only field gap that does not fail the tool; the field is
            ' added to the line layer instead.
            If lNextDOwnIDpos = -1 Then
                If Not (ApConfigGP.AddFieldGP(pAHLayer, "NextDownID", sErrorString)) Then
                    message.AddError(2, sErrorString)
                    Exit Sub
                End If

            End If
            Dim workspace As IWorkspace
            Dim pDataset As IDataset
            pDataset = CType(pFeatureClass, IDataset)
            workspace = pDataset.Workspace

            Dim pOutTable As ITable

            ' The output table lives in the same workspace as the lines and takes the layer name
            ' plus _FS, so a layer named DrainageLine gives DrainageLine_FS.
            pOutTable = m_apProgMgr.pUtils.OpenTable(workspace, pAHLayer.Name & "_FS", Nothing)
            If (pOutTable Is Nothing) Then
                ' When the table is absent, it is created, given an integer FeatureID column and a
                ' NextDownID column defined as in the configuration, and then reopened so
                ' pOutTable refers to it.
                If Not (ApConfigGP.CreateTableGP(workspace.PathName, pAHLayer.Name & "_FS", sErrorString)) Then
                    message.AddError(2, sErrorString)
                    Exit Sub
                End If
                Dim p_gpFieldFeatureID As ApFramework9.ApField
                p_gpFieldFeatureID = New ApFramework9.ApField
                With p_gpFieldFeatureID
                    .Name = "FeatureID"
                    .TagName = "FeatureID"
                    .FieldType = esriFieldType.esriFieldTypeInteger
                End With
                'add FeatureID to table
                If Not (ApConfigGP.AddFieldGP(workspace.PathName & "\" & pAHLayer.Name & "_FS", p_gpFieldFeatureID, sErrorString)) Then
                    message.AddError(2, sErrorString)
                    Exit Sub
                End If
                'add NextDownID to table
                If Not (ApConfigGP.AddFieldGP(workspace.PathName & "\" & pAHLayer.Name & "_FS", pGPParamNextDownField, sErrorString)) Then
                    message.AddError(2, sErrorString)
                    Exit Sub
                End If
                pOutTable = m_apProgMgr.pUtils.OpenTable(workspace, pAHLayer.Name & "_FS", Nothing)
            End If


            ' FeatureID is passed as a literal column name, matching the column created above
            ' rather than the configured FeatureID tag.
            If Not (ESRI.PRIREFEN.ApHydro.ArcHydroOp.FindNextDownID(pFeatureClass, pOutTable, _
                                                       pGPParamFromNodeField.Name, pGPParamToNodeField.Name, _
                                                       pGPParamHydroIDField.Name, pGPParamNextDownField.Name, "FeatureID", _
                                                       trackcancel, sErrorString)) Then
                message.AddError(2, sErrorString)
                Exit Sub
            End If
            ' The configuration, including the earlier layer update, is saved only after the
            ' operation succeeds; every early exit leaves the file unchanged.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)
        Catch ex As Exception
            ' The full exception text, including the stack trace, is reported, whereas Validate
            ' reports only the exception's message.
            message.AddError(2, ex.ToString())
        Finally

        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim gpFunctionFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
            ' A new factory is built on each access, and the name passed here must match the
            ' tool's Name value.
            gpFunctionFactory = New AHGPFunctionFactory
            Return gpFunctionFactory.GetFunctionName("FindNextDownstreamLine")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' The tool reports itself as licensed unconditionally.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property


#End Region
End Class
