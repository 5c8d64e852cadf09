' Adds an ArcMap command that fills the global-watershed feature class with computed parameters.
' When clicked, it first checks that the framework, its XML configuration and a Spatial Analyst
' license are available. FindLayersR then lets the user confirm the watershed and CU polygon
' layers and a data path. A dialog lets the user pick parameters, and the required ones are
' widened with their related fields and derived fields, including fields built from the rows of a
' lookup table. Missing fields are added through the AddField geoprocessing tool, and the field
' list, layers, paths and a cancel tracker go to ExtractParams.ComputeGlobalParameters. OnCreate
' must have stored the application hook before OnClick runs.
Imports System
Imports System.Xml
Imports esriGeometry = ESRI.ArcGIS.Geometry
Imports esriArcMapUI = ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
<ComClass(CmdComputeGlobalParameters.ClassId, CmdComputeGlobalParameters.InterfaceId, CmdComputeGlobalParameters.EventsId), _
  ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdComputeGlobalParameters")> _
Public Class CmdComputeGlobalParameters
    Inherits BaseCommand

#Region "COM Members"
    ''' <summary>
    ''' Fixed COM identities that the ComClass attribute uses for the class, interface and events;
    ''' changing one gives the class a new COM identity, so earlier registrations no longer point to
    ''' it.
    ''' </summary>
    Public Const ClassId As String = "2f8d2ef6-94e2-41e2-8969-2a3042acfe42"
    Public Const InterfaceId As String = "48e5d6a9-027d-42c9-a04d-769666ab0324"
    Public Const EventsId As String = "d5833e1f-fac4-4a61-978d-5bf3f874d6a6"

    ' Begin: Boiler Plate Code for ArcGIS Custom Commands
#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, so that ArcMap lists this command under its
    ''' command category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Delegates to the category helper so that registration and unregistration build the same
        ' registry key.
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Runs when the assembly is unregistered and removes the command from the ArcMap command
    ''' category.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so the key reads
        ' CLSID\{guid} as COM expects.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Uses the same key format as registration so that exactly the entry added there is
        ' removed.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Holds the hook passed to OnCreate; OnClick hands it to the framework check and to the field
    ''' check, so OnCreate has to run first.
    ''' </summary>
    Private m_application As IApplication


    ''' <summary>
    ''' Sets the BaseCommand fields that ArcMap shows for the command; message and tooltip reuse the
    ''' caption, which is also the title of every message box below.
    ''' </summary>
    Public Sub New()

        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Compute Global Parameters"
            m_message = m_caption
            m_toolTip = m_caption
            ' The command name is taken from the runtime type, so renaming the class changes it.
            m_name = Me.GetType().Name

        Catch ex As System.Exception
            ' Any failure here is only traced, so the command is still built, possibly with some
            ' captions unset.
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps the hook and enables the command only inside ArcMap. With a null hook neither the hook
    ''' nor the enabled state is touched, so the base class setting applies.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then

            ' Stored without a type check; the IApplication interface is resolved from the hook
            ' here.
            m_application = hook
            'Disable if it is not ArcMap
            If TypeOf hook Is esriArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs the whole workflow in order: environment checks, layer selection, parameter selection,
    ''' building the field list, adding fields, and then computation. Each failed step shows a
    ''' message and returns, and any exception falls to the final catch and is shown as a message
    ''' box.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ' If the framework is not loaded the command ends silently. Otherwise the XML
            ' configuration is loaded only the first time, so a later click reuses the settings
            ' already in memory.
            If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If
            Else
                Exit Sub
            End If

            ' Bit 2 of the debug level turns on this log line; for example, level 3 (binary 011)
            ' logs, but level 4 (binary 100) does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            End If

            Dim strError As String
            ' The license check reports a problem only through strError. A non-empty text stops
            ' the command before any layer or field work.
            RasterHelper.CheckSpatialAnalystLicense(strError)
            If strError <> "" Then
                MsgBox(strError, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            Dim sMsg As String
            sMsg = ""
            Dim iReturn As Integer
            Dim pAHTLayers As ApLayers
            Dim Datapath As String
            ' Return codes from FindLayersR: 1 means the user cancelled, 0 means the layers were
            ' found, and anything else is a failure whose text, if any, is in sMsg.
            iReturn = FindLayersR(pAHTLayers, Datapath, sMsg)
            'if we passed initial check (no layers out) we can do some further check 
            Select Case iReturn
                Case 1
                    ' A cancel ends the command quietly, with no message.
                    Exit Sub
                Case 0
                    'OK - let's go ahead and run the function
                Case Else
                    If sMsg <> "" Then
                        Call ApConfigG.ShowMessage(sMsg, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1L)
                    End If
                    Exit Sub
            End Select

            'Okay so now we need to define and select the parameters from the XML
            Dim pNode As XmlNode
            ' Reads the ApFields node tagged ApFields under WshParams in the loaded configuration;
            ' it defines every parameter the user can choose from.
            pNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "WshParams", "ApFields[@TagName='ApFields']", "", "")
            Dim pApFields As ApFields
            If (pNode IsNot Nothing) Then
                pApFields = ApConfigWork.apProgMgr.GetApFields(pNode)
            Else
                MsgBox("Parameters not defined in the XML.", , m_caption)
                Exit Sub
            End If
            'Bring up the form to allow the user to select which parameters to compute

            Dim selectionCount As Integer = 0
            ' The dialog gets the full parameter set. After OK, its cApFields replaces pApFields,
            ' so the later lookups by tag name search the set the dialog returned.
            Dim selectParamDialog As New FormSelectParameters
            With selectParamDialog
                Call .init(pApFields, 0, False)
            End With
            selectParamDialog.ShowDialog()
            ' On cancel nothing has been changed yet, so the command can simply return.
            If selectParamDialog.bCancelled Then
                selectParamDialog.Close()
                Exit Sub
            Else
                pApFields = selectParamDialog.cApFields
                selectionCount = selectParamDialog.selectionCount
                selectParamDialog.Close()
            End If
            ' Shows the number of chosen parameters in the framework's message area; DoEvents lets
            ' the window repaint before the long work starts.
            ApConfigWork.apProgMgr.SetMsg(CStr(selectionCount) & " parameter(s) selected.")
            System.Windows.Forms.Application.DoEvents()


            'Create the geoprocessor object 
            Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' One geoprocessor instance is reused for every AddField call below.
            pGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

            'Need to create a list of all the required fields, including those that are derived from other fields
            Dim pAllApFields As New ApFields
            Dim pApField As ApField
            ' Only fields flagged Required in the returned set are kept; these are taken to be the
            ' user's choices.
            For Each pApField In pApFields.Values
                If pApField.Required Then
                    pAllApFields.Add(pApField, pApField.TagName)
                End If
            Next


            Dim pAllGlobalApFields As New ApFields

            Dim pAHTLayer As ApLayer
            'item 1 - add the requirements for the derived parameters
            For Each pApField In pAllApFields.Values
                If Not pApField.ApLayers Is Nothing Then
                    If Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then

                        pAHTLayer = pApField.ApLayers.GetApLayerByTagName("RelatedParams")
                        If Not pAHTLayer Is Nothing Then
                            For Each pAppField In pAHTLayer.Fields.Values
                                Dim pGlobalParamAppField As ApField
                                pGlobalParamAppField = pApFields.GetApFieldByTagName(pAppField.TagName)
                                If Not pGlobalParamAppField Is Nothing Then

                                    'Assume that all 1st level derived parameters come from the NHD flowlines (excluding the global tag)
                                    If Not pGlobalParamAppField.ApLayers Is Nothing Then
                                        Dim pGlobalParamAHTLayer As ApLayer
                                        pGlobalParamAHTLayer = pGlobalParamAppField.ApLayers.GetApLayerByTagName("RelatedParams")
                                        If Not pGlobalParamAHTLayer Is Nothing Then
                                            Dim pRequiredAppField As ApField = Nothing
                                            For Each pAppField2 In pGlobalParamAHTLayer.Fields.Values

                                                pRequiredAppField = pApFields.GetApFieldByTagName(pAppField2.TagName)
                                                If Not pRequiredAppField Is Nothing Then
                                                    ' Marking the field Required here also changes the
                                                    ' shared ApField object in pApFields, so the
                                                    ' watershed field check below treats it as required.
                                                    pRequiredAppField.Required = True
                                                    pAllGlobalApFields.Add(pRequiredAppField, pRequiredAppField.TagName)
                                                End If
                                            Next
                                        End If
                                    End If

                                    ' The related parameter is added after its own requirements,
                                    ' so pAllGlobalApFields lists dependencies before the fields
                                    ' that use them.
                                    pGlobalParamAppField.Required = True
                                    pAllGlobalApFields.Add(pGlobalParamAppField, pGlobalParamAppField.TagName)
                                End If
                            Next
                        End If

                    End If
                End If
            Next

            'item 2 - now copy in the field list
            Dim pGlobalParamApfield2 As ApField
            ' The selected fields themselves go in last, after everything they depend on.
            For Each pGlobalParamApfield2 In pAllApFields.Values
                pAllGlobalApFields.Add(pGlobalParamApfield2, pGlobalParamApfield2.TagName)
            Next
            'Open the watershed layer and table
            Dim pApLayer1 As ApLayer
            ' GlobalWatershed is one of the layers that FindLayersR registered, and its feature
            ' class is the table that receives new fields and computed values.
            pApLayer1 = pAHTLayers.GetApLayerByTagName("GlobalWatershed")
            Dim pFLayer As IFeatureLayer = pApLayer1.pLayer
            Dim pInTable As ITable = pFLayer.FeatureClass

            'Now create a new applayer that includes all the DerivedParams layer just in case we need it

            Dim pAllApFields2 As New ApFields
            Dim pWhereApField As ApField
            Dim pApField5 As ApField
            ' Builds the final list of fields to compute. A field with a DerivedParams layer is
            ' replaced by that layer's fields. A field with a LOOKUPTABLE additional parameter is
            ' replaced by one field per lookup row. Any other field is added as it is.
            For Each pWhereApField In pAllGlobalApFields.Values
                Dim pRequireLookup As Boolean
                ' Reset on each pass because a Dim inside a loop without an initializer keeps its
                ' value from the previous pass.
                pRequireLookup = False
                If Not pWhereApField Is Nothing Then
                    If Not pWhereApField.ApLayers Is Nothing Then
                        If Not pWhereApField.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                            Dim pApFields2 As ApFields
                            pApFields2 = pWhereApField.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                            If Not pApFields2 Is Nothing Then
                                For Each pApField5 In pApFields2.Values

                                    If Not pApField5 Is Nothing Then
                                        pAllApFields2.Add(pApField5, pApField5.TagName)
                                        ' Once derived fields are found, the parent field is left
                                        ' out of the list and the lookup check is skipped.
                                        pRequireLookup = True
                                    End If
                                Next


                            End If
                        End If
                    End If
                    'check for a lookup table as well
                    If pRequireLookup = False Then
                        Dim sLookupTable As String = ""
                        Dim pKeyValueString As dCollection
                        ' Additional parameters are parsed as key=value pairs separated by
                        ' semicolons; only the LOOKUPTABLE key is read here.
                        pKeyValueString = pWhereApField.GetAdditionalParams("", ";", "=", False)
                        If Not pKeyValueString Is Nothing Then
                            ' If there are no additional params, sLookupTable stays "", so the
                            ' lookup branch is skipped.
                            sLookupTable = "" & pKeyValueString.GetValueString("LOOKUPTABLE", "")
                        End If
                        If sLookupTable <> "" Then
                            If Not pWhereApField.ApLayers Is Nothing Then
                                Dim pLayerLookupTable As ApLayer
                                ' The LOOKUPTABLE value is the tag of an ApLayer attached to the
                                ' field, and that layer describes the lookup table.
                                pLayerLookupTable = pWhereApField.ApLayers.GetApLayerByTagName(sLookupTable)
                                If Not pLayerLookupTable Is Nothing Then
                                    ' Set as soon as the lookup layer exists, so the parent field
                                    ' is left out of the list even if the table cannot be opened
                                    ' or yields no rows.
                                    pRequireLookup = True
                                    'We have accounted for a lookup table so we need to add all the derived parameters
                                    'Check to see if we have a fields for user value and feature value field - otherwise we can't.  
                                    Dim pUserValueField As ApField
                                    Dim pFeatureValueField As ApField
                                    ' VALUEFIELD is the column of user values and is required.
                                    ' FIELDNAME optionally gives the name of the field to create
                                    ' for each row.
                                    pUserValueField = pLayerLookupTable.Fields.GetApFieldByTagName("VALUEFIELD")
                                    pFeatureValueField = pLayerLookupTable.Fields.GetApFieldByTagName("FIELDNAME")
                                    If Not pUserValueField Is Nothing Then

                                        Dim pTable As ITable
                                        'open the lookup table from the map
                                        If Not ApConfigWork.pApProgMgr.pMap Is Nothing Then
                                            ' The table is found in the current map by the lookup
                                            ' layer's name and stored on the layer, so a map
                                            ' without that table leaves pTable empty.
                                            pLayerLookupTable.pTable = ApConfigWork.pApProgMgr.pUtils.GetpTable(ApConfigWork.pApProgMgr.pMap, pLayerLookupTable.Name, esriDatasetType.esriDTAny, "")
                                            pTable = pLayerLookupTable.pTable
                                        End If

                                        If Not pTable Is Nothing Then
                                            Dim userValueFieldNum As Long
                                            Dim userValueTagNum As Long
                                            userValueFieldNum = pTable.FindField(pUserValueField.Name)
                                            ' A value of -1 means there is no name column, so
                                            ' names are built from the user value instead.
                                            userValueTagNum = -1
                                            If Not pFeatureValueField Is Nothing Then
                                                userValueTagNum = pTable.FindField(pFeatureValueField.Name)
                                            End If
                                            If userValueFieldNum > -1 Then
                                                Dim pCursor As ICursor
                                                Dim pRow As IRow
                                                ' A null filter returns every row of the lookup
                                                ' table. Each row becomes one field, unless its name
                                                ' comes out empty.
                                                pCursor = pTable.Search(Nothing, False)
                                                pRow = pCursor.NextRow

                                                Dim pAllApFields3 As ApFields
                                                pAllApFields3 = New ApFields
                                                While Not pRow Is Nothing
                                                    Dim sUserValue As String
                                                    Dim sfeatureFieldName As String
                                                    sUserValue = "" & pRow.Value(userValueFieldNum)
                                                    If userValueTagNum > -1 Then
                                                        sfeatureFieldName = "" & pRow.Value(userValueTagNum)
                                                    Else
                                                        ' For example, a row whose user value is 25 and
                                                        ' which has no name column produces a field called
                                                        ' VALUE_25.
                                                        sfeatureFieldName = "VALUE_" & sUserValue
                                                    End If
                                                    If sfeatureFieldName <> "" Then
                                                        pApField5 = New ApField
                                                        ' Each generated field copies the parent field's
                                                        ' type, width, decimals and null setting, so all
                                                        ' values from one lookup share the same storage
                                                        ' format.
                                                        pApField5 = pAllApFields3.Create(sfeatureFieldName, ApField.ApFieldMustExist.MustNotExist, pWhereApField.FieldType, sfeatureFieldName, "VALUE_" & sUserValue, pWhereApField.FieldWidth, pWhereApField.Decimals, sfeatureFieldName, pWhereApField.AllowNull)
                                                        pAllApFields3.Add(pApField5, pApField5.TagName)
                                                        ' Added both to the per-lookup set, which becomes
                                                        ' the new DerivedParams layer, and to the final list
                                                        ' that is computed.
                                                        pAllApFields2.Add(pApField5, pApField5.TagName)
                                                    End If
                                                    pRow = pCursor.NextRow
                                                End While

                                                If pAllApFields3.Count > 0 Then
                                                    'let's now create the new app layer - do we need to add to the app field's app layer?
                                                    Dim pAppLayer3 As ApLayer
                                                    pAppLayer3 = New ApLayer
                                                    ' Attaching the generated fields as a DerivedParams
                                                    ' layer on the parent field means the DerivedParams
                                                    ' branch above handles this field if it is met
                                                    ' again.
                                                    pAppLayer3 = pWhereApField.ApLayers.Create("DerivedParams", True)
                                                    pAppLayer3.Fields = pAllApFields3
                                                    pWhereApField.ApLayers.Add(pAppLayer3, pAppLayer3.TagName)
                                                End If

                                                If Not pCursor Is Nothing Then
                                                    ' The cursor is released explicitly so the COM
                                                    ' object does not keep the lookup table open until
                                                    ' garbage collection.
                                                    Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                                    pCursor = Nothing
                                                End If

                                            End If
                                        End If


                                    End If


                                End If
                            End If
                        End If

                    End If
                    If pRequireLookup = False Then
                        ' Reached only when neither derived fields nor a lookup layer were found,
                        ' so the field is computed under its own name.
                        pAllApFields2.Add(pWhereApField, pWhereApField.TagName)
                    End If
                End If
            Next

            'Check to see if the required fields are available on the watershed
            Dim pDS1 As IGeoDataset
            pDS1 = pFLayer
            Dim pDatasetA As IDataset
            pDatasetA = pFLayer.FeatureClass
            Dim pWatershedfields2 As New ApFields
            ' Collects the required fields that are missing from the watershed feature class,
            ' keyed by field name rather than by tag.
            For Each pApField In pAllApFields2.Values
                If pApField.Required Then
                    If pFLayer.FeatureClass.Fields.FindField(pApField.Name) < 0 Then
                        'don't have it - add to list
                        pWatershedfields2.Add(pApField, pApField.Name)
                    End If
                End If
            Next

            If pWatershedfields2.Count > 0 Then
                Dim sMSG2 As String
                sMSG2 = ""
                ' AllFieldsOk gets the missing fields, the layer and its workspace. The layer and
                ' table are read again from pApLayer1 afterwards so the later steps use whatever
                ' layer it holds after this call.
                Call ApConfigWork.apProgMgr.pUtils.AllFieldsOk(m_application, pApLayer1, pWatershedfields2, pDatasetA.Workspace, sMSG2)
                pFLayer = pApLayer1.pLayer
                pInTable = pFLayer.FeatureClass
            End If

            'Now add the fields that don't exist
            Dim pApField2 As ApField
            ' Every field in the final list that is still missing, required or not, is created
            ' with the AddField_management tool. The arguments follow that tool's order: table,
            ' name, type, precision, scale, length, alias, nullable, required, domain.
            For Each pApField2 In pAllApFields2.Values
                If Not pApField2 Is Nothing Then
                    If pInTable.FindField(pApField2.Name) < 0 Then

                        Dim pVarArray As IVariantArray
                        pVarArray = New VarArray
                        ' The tool is given the full path of the feature class rather than the
                        ' layer object.
                        pVarArray.Add(pApLayer1.FullDataPathFC)
                        pVarArray.Add(pApField2.Name)
                        Select Case pApField2.FieldType
                            Case esriFieldType.esriFieldTypeDouble
                                ' For doubles the width and decimals become precision and scale;
                                ' for example, width 10 and decimals 2 give a DOUBLE(10,2) field.
                                pVarArray.Add("DOUBLE")
                                pVarArray.Add(pApField2.FieldWidth)
                                pVarArray.Add(pApField2.Decimals)
                                pVarArray.Add("")
                            Case esriFieldType.esriFieldTypeString
                                pVarArray.Add("TEXT")
                                pVarArray.Add("")
                                pVarArray.Add("")
                                ' For text only the length is set, taken from the field width.
                                pVarArray.Add(pApField2.FieldWidth)
                            Case esriFieldType.esriFieldTypeDate
                                pVarArray.Add("DATE")
                                pVarArray.Add("")
                                pVarArray.Add("")
                                pVarArray.Add("")
                            Case esriFieldType.esriFieldTypeInteger
                                pVarArray.Add("LONG")
                                pVarArray.Add(pApField2.FieldWidth)
                                pVarArray.Add("")
                                pVarArray.Add("")
                            Case esriFieldType.esriFieldTypeSmallInteger
                                pVarArray.Add("SHORT")
                                pVarArray.Add(pApField2.FieldWidth)
                                pVarArray.Add("")
                                pVarArray.Add("")
                            Case esriFieldType.esriFieldTypeSingle
                                ' Single-precision fields are created as DOUBLE, the same as any
                                ' type not listed.
                                pVarArray.Add("DOUBLE")
                                pVarArray.Add(pApField2.FieldWidth)
                                pVarArray.Add(pApField2.Decimals)
                                pVarArray.Add("")
                            Case Else
                                pVarArray.Add("DOUBLE")
                                pVarArray.Add(pApField2.FieldWidth)
                                pVarArray.Add(pApField2.Decimals)
                                pVarArray.Add("")
                        End Select
                        pVarArray.Add(pApField2.AliasName)
                        ' New fields are always nullable; the empty required argument leaves the
                        ' tool's default.
                        pVarArray.Add("NULLABLE")
                        pVarArray.Add("")
                        pVarArray.Add(pApField2.DomainName)
                        Dim pGPResults1 As IGPMessages

                        pGPResults1 = pGeoProcessor.Execute("AddField_management", pVarArray, Nothing)

                        ' The first field that cannot be created stops the command; fields created
                        ' before it stay in the table.
                        If pGPResults1.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError Then
                            strError = "Cannot create field " & pApField2.Name & "."
                            MsgBox(strError, , m_caption)
                            Exit Sub
                        End If
                    End If
                End If
            Next

            'set up paths here
            Dim pPaths1 As New Hashtable

            Dim spath1 As String
            spath1 = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "WshParams", "RASTERDATAPATH", "", "")
            If spath1 <> "" Then
                ' Makes sure the raster path ends with a backslash, so that later file names can
                ' be appended directly.
                spath1 = IIf(Right(spath1, 1) = "\", spath1, spath1 & "\")
                If ApConfigBasic.DirExist(spath1, False) Then
                    ApConfigBasic.HashtableAddValue(pPaths1, "RASTERDATAPATH", spath1, True)
                Else
                    ' A missing directory is recorded in strError but does not stop the run; the
                    ' text goes to ComputeGlobalParameters through strError and is shown with the
                    ' final result.
                    strError = "RASTERDATAPATH " & spath1 & " does not exist."
                End If
            End If

            spath1 = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "WshParams", "VECTORDATAPATH", "", "")
            If spath1 <> "" Then
                ' The vector path is accepted only if it opens as a feature workspace.
                If Not ApConfigWork.apProgMgr.pUtils.OpenFeatureWorkspace(spath1) Is Nothing Then
                    ApConfigBasic.HashtableAddValue(pPaths1, "VECTORDATAPATH", spath1, True)
                Else
                    strError = "VECTORDATAPATH " & spath1 & " does not exist."
                End If
            End If

            'compute global parameters here 
            Dim pTrackCancel23 As ITrackCancel
            ' The cancel tracker is shared between the progress dialog and the computation, so
            ' pressing Cancel in the dialog reaches ComputeGlobalParameters.
            pTrackCancel23 = New CancelTracker()
            Dim pdialog23 As IProgressDialog2
            pdialog23 = New ProgressDialogFactoryClass().Create(pTrackCancel23, 0)
            pdialog23.Description = "Computing global parameters..."
            pdialog23.Title = m_caption
            pdialog23.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pdialog23.CancelEnabled = True


            Dim rtn3 As Integer
            Dim sMsg3 As String
            Try
                ' Passes the confirmed layers, the data path, the configuration node, the final
                ' field list, the current map, the path table and the cancel tracker. The result
                ' text comes back in sMsg3 and strError.
                rtn3 = WshpTools.ExtractParams.ComputeGlobalParameters(pAHTLayers, Datapath, ApConfig.ConfigNodeName("ArcHydroTools.xml"), m_caption, False, sMsg3, strError, pAllApFields2, Datapath, ApConfigWork.pApProgMgr.pMap, "", False, pPaths1, Nothing, pTrackCancel23)
            Finally
                ' Placed in Finally so the progress dialog is hidden even when the computation
                ' throws.
                pdialog23.HideDialog()
            End Try
            pTrackCancel23 = Nothing

            ' Combines both message texts, strError first and sMsg3 on a new line, so one box
            ' shows everything.
            If sMsg3 <> "" Then
                If strError <> "" Then
                    strError = strError & vbNewLine & sMsg3
                Else
                    strError = sMsg3
                End If
            End If
            ' Any text at all, including a path warning from above, is shown instead of the
            ' success message.
            If strError <> "" Then  'if we have messages contained in the return string, then show those messages, ending...
                MsgBox(strError, , m_caption)
                Exit Sub
            Else
                MsgBox(m_caption & " successfully completed.", , m_caption)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, , m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the two layers the command needs and shows the layer selection form with the saved
    ''' data path. It stores the path the user confirms and returns 0 for success, 1 for cancel, 2
    ''' for an exception, or any other code that FindApLayers returns.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ESRI.PRIREFEN.ApFramework.ApLayers, ByRef Datapath As String, ByRef sMsg As String) As Integer

        'API: FindLayers
        Dim rtn1 As Integer
        rtn1 = 0
        Dim thisform1 As FormComputeGlobalParameters
        Try

            Dim pApWS As ApProgworkMgr
            pApWS = ApConfigWork.apProgMgr

            'moved here. Not a good idea to put it here?  Layer names are embedded here.
            If cApLayers Is Nothing Then
                ' A layer collection passed in by the caller is extended; a null one is created so
                ' that the caller gets it back through ByRef.
                cApLayers = New ApLayers
            End If
            Dim pApLayer1 As ApLayer
            Dim pField1 As ApField
            ' GlobalWatershed must have a HYDROID field; FindApLayers checks this when it matches
            ' map layers.
            pApLayer1 = cApLayers.Create("GlobalWatershed", True)


            With pApLayer1.Fields
                'HydroID
                pField1 = .Create("HYDROID", ApField.ApFieldMustExist.MustExist)
                .Add(pField1, pField1.TagName)
            End With
            cApLayers.Add(pApLayer1, pApLayer1.TagName)

            ' The CU polygon layer must have a NAME field.
            pApLayer1 = cApLayers.Create("CUPolygon", True)
            With pApLayer1.Fields
                pField1 = .Create("NAME", ApField.ApFieldMustExist.MustExist)
                .Add(pField1, pField1.TagName)
            End With
            cApLayers.Add(pApLayer1, pApLayer1.TagName)

            Dim sCaption1, sHelp1, msg2 As String
            sCaption1 = Me.m_caption
            ' The help file is looked up in the executable's directory.
            sHelp1 = ApConfig.getExePath & ApConfigAHT.helpFileName
            msg2 = Me.m_caption

            Dim pForm1 As ApForm

            Dim iUseCustForm As Integer
            iUseCustForm = 1

            Dim iVerify, nCols, iGap, iMinInputWidth, iMinLabelWidth As Integer
            Dim dChar2Width As Double
            ' Layout settings for the generated form: one column, a 5-pixel gap, minimum widths of
            ' 100 for inputs and 60 for labels, and 0.8 as the character-to-width factor.
            iVerify = 1
            nCols = 1
            iGap = 5
            iMinInputWidth = 100
            iMinLabelWidth = 60
            dChar2Width = 0.8

            Dim iUseDescName As Integer
            iUseDescName = 1

            ' Initialise the progress form and show the form if utilising the Graphical User Interface (GUI).
            pForm1 = Nothing
            ' iUseCustForm is fixed at 1, so the form is always created. The cancel check after
            ' FindApLayers depends on that.
            If iUseCustForm = 0 Then
                ' We aren't using the GUI, so don't show the progress form.

                pForm1 = Nothing
            Else
                ' We are using the GUI, so initialise the progress form.

                pForm1 = New FormComputeGlobalParameters
                thisform1 = pForm1

                ' Fills the form with the last data path saved under GlobalPointDelineation, so
                ' the user starts from the previous choice.
                Datapath = pApWS.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "GlobalPointDelineation", "DataPath", "", "")

                thisform1.txtGlobalDatapath.Text = Datapath

                ' Default the Add To Map to false.
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            '************************************************
            '******************Test Layers - Workspace*******
            '************************************************

            rtn1 = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, sCaption1, sHelp1, msg2, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pForm1, 1)

            ' pForm1 is not checked for Nothing; it is always set because iUseCustForm is 1.
            If pForm1.bCancelled Then
                ' A cancel returns before the data path is read back, so the saved path stays as
                ' it was.
                rtn1 = 1
                Return rtn1
            End If
            thisform1 = pForm1
            ' Whatever path the user leaves in the form is written back to the configuration and
            ' returned to OnClick through ByRef, even if FindApLayers returned an error code.
            Datapath = thisform1.txtGlobalDatapath.Text
            pApWS.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "GlobalPointDelineation", "DataPath", Datapath, "")

        Catch ex As Exception
            ' Any exception becomes return code 2, with its text in sMsg for OnClick to show.
            rtn1 = 2
            sMsg = "FindLayers,-192 " & ex.Message
        Finally
            ' Only clears the local reference; the form object itself is not closed here.
            thisform1 = Nothing
        End Try

        Return rtn1
    End Function


End Class
