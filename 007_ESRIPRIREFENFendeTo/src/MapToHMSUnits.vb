' Adds a map command that rewrites length and area fields of configured feature layers in the
' units the user picks, and records that choice in the BasinHeader table. OnClick checks that the
' document is saved and the configuration loads, then calls MaptoHMMSWp. MaptoHMMSWp resolves the
' raw DEM raster and the layers listed in the configuration into an ApLayers collection, then
' passes it to MaptoHMMSWk. MaptoHMMSWk gets the map's meters per unit from the DEM, shows a modal
' unit selection form built from the PROJUNIT field domain, and runs CalculateField on each
' configured field. It then writes the chosen domain code into BasinHeader. Results and errors
' flow back through a ByRef message string, which OnClick shows.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoAnalyst 'CalculateFlowLengthUpDown
Imports System.Windows.Forms
Imports System.IO
Imports System.String
Imports ESRI.PRIREFEN.ApFramework.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork

<ComClass(MapToHMSUnits.ClassId, MapToHMSUnits.InterfaceId, MapToHMSUnits.EventsId)> _
Public Class MapToHMSUnits
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "DBDB5805-AE26-456B-9742-46030CEE819E"
    Public Const InterfaceId As String = "1C1F12E7-3B4C-4AFE-A171-3B1F2FC0DE63"
    Public Const EventsId As String = "F3555512-8673-4D7B-8D82-F4C0E694C2AE"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    ''' <summary>
    ''' m_map and m_activeview are set only in OnClick; MaptoHMMSWp, MaptoHMMSWk and its Finally
    ''' refresh depend on them, so those methods must run after OnClick has assigned them.
    ''' </summary>
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen
    Public Sub New()

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)

        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Map to HMS Units"
        m_message = "Map to HMS Units"

        m_name = m_category & "_" & m_caption 'localizable text 
        m_toolTip = m_caption

        ' The result is ignored here; OnClick loads the configuration again and stops if that
        ' fails.
        Call ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "MapToHMSUnits", apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apcHelpTopicID), "", "")
        ' When no help topic is configured, the caption is used as the topic.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()

        Try

            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)


            Dim strError As String = ""
            If Not apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                strError = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(strError, vbInformation, m_caption)
                Exit Sub
            End If

            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                strError = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(strError, vbInformation, m_caption)
                Exit Sub
            End If

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' strError is filled ByRef by MaptoHMMSWp and MaptoHMMSWk, with either an error, the
            ' success message, or nothing.
            Call MaptoHMMSWp(strError)

            ' An empty string or the text "20000" is not shown; any other text is shown, including
            ' the success message set by MaptoHMMSWk.
            If strError <> "" Then
                If strError <> CStr(20000) Then
                    MsgBox(strError, MsgBoxStyle.Information, m_caption)
                End If
                Exit Sub
            End If

        Catch ex As System.Exception
            MsgBox(ex.Message, vbInformation, m_caption)

        Finally


        End Try
    End Sub

    ''' <summary>
    ''' Builds the ApLayers collection that MaptoHMMSWk needs and reports failures through
    ''' exMessage. First comes a fixed RawDEM raster layer. Then each layer from the MapToHMSUnits
    ''' configuration node is marked as optional input and has its fields rebuilt as required Double
    ''' fields. All of them are resolved against the map through GetApLayersByCollection.
    ''' </summary>
    Private Sub MaptoHMMSWp(ByRef exMessage As String)
        Dim fldApp As ESRI.PRIREFEN.ApFramework.ApField
        Dim fld As ESRI.PRIREFEN.ApFramework.ApField
        Dim fldAppObject As ESRI.PRIREFEN.ApFramework.ApLayer
        Dim fldAppObjects As ESRI.PRIREFEN.ApFramework.ApLayers
        Dim fldAppObjectsIn As ESRI.PRIREFEN.ApFramework.ApLayers
        Dim apObjIn As ESRI.PRIREFEN.ApFramework.ApLayer
        Dim apLayersOutResult As dCollection
        Dim aLayer As String
        Dim tmpNode As Xml.XmlNode
        Dim apFields As ESRI.PRIREFEN.ApFramework.ApFields
        Dim apErr As ESRI.PRIREFEN.ApFramework.ApError
        Try
            ' The active project ID setting falls back to 999 when empty, and it is stored on
            ' HMSConfig only if it parses as a number.
            aLayer = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "ActiveProjectID", "", "")
            aLayer = IIf(aLayer = "", 999, aLayer)
            If IsNumeric(aLayer) Then
                HMSConfig.ProjectID = CType(aLayer, Long)
            End If

            tmpNode = apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "MapToHMSUnits", "ApLayers", "", "")
            'Create a base layer for the approach
            fldAppObjects = New ApLayers
            ' RawDEM is added first as an existing raster layer keyed by its tag name; MaptoHMMSWk
            ' looks it up by that tag to get the map units.
            fldAppObject = fldAppObjects.Create("RawDEM", True, ApLayer.ApLayerType.apRasterLayer, ApLayer.ApLayerCreation.apExisting, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, False)
            fldAppObjects.Add(fldAppObject, fldAppObject.TagName)
            If tmpNode IsNot Nothing Then
                fldAppObjectsIn = apProgMgr.GetApLayers(tmpNode, "TagName")

                apLayersOutResult = New dCollection
                apLayersOutResult.Add(m_caption, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apcCaption))
                ' Spaces in the help topic become underscores in the help anchor, so "Map to HMS
                ' Units" becomes "#Map_to_HMS_Units".
                apLayersOutResult.Add(ApConfig.AppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Microsoft.VisualBasic.Replace(Strings.Trim(m_helpTopic), Chr(32), Chr(95)), apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apcHelpFileWT))
                apLayersOutResult.Add(m_helpTopic, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apcHelpTopicID))
                ' These keyed entries tell GetApLayersByCollection the caption, help, map name and
                ' configuration node to use when it resolves the layers.
                apLayersOutResult.Add(1, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apcCalcProps))
                apLayersOutResult.Add(m_map.Name, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apcMapName))
                apLayersOutResult.Add(HMSConfig.HMSConfigNodeName, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apcConfigFileNode))

                'Setup the layer schemas
                For Each apObjIn In fldAppObjectsIn.Values
                    apObjIn.ForInput = True
                    apObjIn.AllowNull = True
                    apFields = New ApFields
                    For Each fld In apObjIn.Fields.Values
                        ' Each field keeps its tag, name, description, width and decimals, but is
                        ' forced to the Double type, must exist, and is marked required.
                        fldApp = apFields.Create(fld.TagName, ApField.ApFieldMustExist.apTrue, esriFieldType.esriFieldTypeDouble, fld.Name, fld.Desc, fld.FieldWidth, fld.Decimals)
                        fldApp.Required = True
                        apFields.Add(fldApp, fldApp.TagName)
                    Next

                    apObjIn.Fields = apFields
                    fldAppObjects.Add(apObjIn, apObjIn.TagName)
                Next

                ' The returned collection holds the resolved layers under key "0" and an ApError
                ' under key "1".
                apLayersOutResult = apProgMgr.GetApLayersByCollection(fldAppObjects, apLayersOutResult) 'Dimensions the apLayers collection and make it empty
                fldAppObjects = apLayersOutResult.GetValue(CStr(0))
                ' If neither layers nor an error come back, exMessage keeps its incoming value and
                ' the method simply ends.
                If fldAppObjects Is Nothing Then
                    apErr = apLayersOutResult.GetValue(CStr(1))
                    If Not apErr Is Nothing Then
                        exMessage = apErr.Message
                        Exit Sub
                    End If
                Else
                    ' Only exMessage is used here; the function's return value is discarded.
                    Call MaptoHMMSWk(fldAppObjects, exMessage)
                End If
            Else
                exMessage = "Map to HMS fields are not defined in the XML."
                Exit Sub
            End If

        Catch ex As Exception
            ' Exceptions in this method are shown directly, titled with the method name, and leave
            ' exMessage as it was.
            MsgBox(ex.Message, vbInformation, "MaptoHMMSWp")
        End Try

    End Sub
    ' Change the units from meters to miles
    Public Function MaptoHMMSWk(ByVal apLayers As ESRI.PRIREFEN.ApFramework.ApLayers, ByRef exMessage As String) As String

        ' The unit factors depend on the user's choice in the modal form. A cancel returns the
        ' text "20000" without changing exMessage. Fields are converted only when both their
        ' source and target fields exist on the layer.
        Try

            Dim apLayer As ESRI.PRIREFEN.ApFramework.ApLayer
            Dim apObjIns As ESRI.PRIREFEN.ApFramework.ApLayer
            Dim apObjInsRef As ESRI.PRIREFEN.ApFramework.ApLayers
            Dim apObjIn As ESRI.PRIREFEN.ApFramework.ApLayer
            Dim apObjInField As ESRI.PRIREFEN.ApFramework.ApField
            Dim pRasterLayerIn As IRasterLayer
            Dim pFeatureLayer As IFeatureLayer
            Dim pGeoDataset As IGeoDataset
            Dim pFeatureClass As IFeatureClass
            Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
            Dim pVectorWorkspace As IWorkspace
            Dim apFieldsCollection As dCollection
            Dim strSourceField As String
            Dim strDimension As String
            Dim strExpression As String

            Dim pDataset As IDataset
            Dim MetersPerUnit As Double
            Dim feetPerUnit As Double
            Dim squiremilesPerUnit As Double
            Dim pGeoprocessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim saveoption As Boolean
            Dim variables1 As IVariantArray
            Dim UnitsDomain As ICodedValueDomain
            Dim frmUnitSelectionForm As frmHMSUnitSelection
            Dim tmpNode As Xml.XmlNode
            Dim aCursor As ESRI.ArcGIS.Geodatabase.ICursor
            Dim atableRow As ESRI.ArcGIS.Geodatabase.IRow
            Dim retValuecode As String
            Dim fldIDX As Integer

            apLayer = apLayers.GetApLayerByTagName("RawDEM")
            pRasterLayerIn = apLayer.pLayer
            pGeoDataset = pRasterLayerIn.Raster

            ' On an empty message, MetersPerUnit holds the DEM's linear unit in meters; any
            ' message aborts before the form is shown.
            exMessage = m_hmsFunctions.ReturnMetersPerUnit(pGeoDataset, m_map, MetersPerUnit)

            If exMessage <> "" Then
                Exit Function
            End If

            pVectorWorkspace = m_utilsGen.OpenVectorWorkSpace(apProgMgr.GetVectorLocation(HMSConfig.HMSConfigNodeName, m_map.Name), m_app.hWnd)

            ' Any unit selection form still open from an earlier run is closed before a new one is
            ' created.
            If HMSUnitSelectionForms.UnitSelectionForm IsNot Nothing Then
                HMSUnitSelectionForms.UnitSelectionForm.Close()
            End If
            ' The BasinHeader table is looked up by its starting name in the vector workspace
            ' configured for this map.
            pTable = m_hmsFunctions.OpenTableWithStartName(pVectorWorkspace, "BasinHeader")

            If pTable Is Nothing Then
                exMessage = "BasinHeader table could not be found!"
                Exit Function
            End If

            ' The coded value domain of PROJUNIT supplies the form's unit choices and later maps
            ' the chosen text back to a code.
            Dim pField As IField = pTable.Fields.Field(pTable.FindField("PROJUNIT"))
            UnitsDomain = pField.Domain
            frmUnitSelectionForm = New frmHMSUnitSelection(UnitsDomain)
            HMSUnitSelectionForms.UnitSelectionForm = frmUnitSelectionForm
            HMSUnitSelectionForms.UnitSelectionForm.ShowDialog()

            ' On cancel the text "20000" is returned while exMessage is still empty from the check
            ' after ReturnMetersPerUnit, so OnClick shows nothing.
            If HMSUnitSelectionForms.UnitSelectionForm Is Nothing Then
                Return CStr(20000)
            End If

            If Not HMSUnitSelectionForms.UnitSelectionForm.bok Then
                Return CStr(20000)
            End If

            ' The chosen unit text is saved to the configuration before any field is changed.
            apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "MapToHMSUnits", "HMSUnits", HMSUnitSelectionForms.UnitSelectionForm.cboUnits.Text, "")
            ' Index 0 yields feet and square miles; any other index yields meters and square
            ' kilometers. With MetersPerUnit = 1, index 0 gives 3.280839895 ft per unit and
            ' (1/1609.344)^2 ≈ 3.861e-7 sq mi per unit, while another index gives 1 and 1e-6.
            If HMSUnitSelectionForms.UnitSelectionForm.cboUnits.SelectedIndex = 0 Then
                feetPerUnit = MetersPerUnit * 3.280839895
                squiremilesPerUnit = ((MetersPerUnit / 1609.344) ^ 2)
            Else
                feetPerUnit = MetersPerUnit
                squiremilesPerUnit = ((MetersPerUnit / 1000) ^ 2)
            End If

            tmpNode = apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "MapToHMSUnits", "ApLayers", "", "")
            pGeoprocessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' AddOutputsToMap is turned off during the field calculations and restored to its
            ' saved value after the loop.
            saveoption = pGeoprocessor.AddOutputsToMap
            pGeoprocessor.AddOutputsToMap = False

            If tmpNode IsNot Nothing Then

                ' The configuration is read again to get each field's SOURCEFIELD and DIMENSION
                ' parameters, and each configured layer is paired with its resolved layer by tag
                ' name.
                apObjInsRef = apProgMgr.GetApLayers(tmpNode, "TagName")

                For Each apObjIns In apObjInsRef.Values
                    apObjIn = apLayers.GetApLayerByTagName(apObjIns.TagName)

                    ' Layers that were not found in the map are skipped.
                    If apObjIn.pLayer IsNot Nothing Then

                        'Check to see if the layer exists
                        pFeatureLayer = apObjIn.pLayer
                        pFeatureClass = pFeatureLayer.FeatureClass
                        pDataset = pFeatureClass
                        pVectorWorkspace = pDataset.Workspace

                        For Each apObjInField In apObjIns.Fields.Values

                            apFieldsCollection = apObjInField.GetAdditionalParams
                            strSourceField = apFieldsCollection.GetValueString("SOURCEFIELD", "")
                            strDimension = apFieldsCollection.GetValueString("DIMENSION", "")

                            ' FindField gives -1 for a missing field; the > 0 test also skips a
                            ' field at index 0.
                            If pFeatureClass.FindField(strSourceField) > 0 AndAlso pFeatureClass.FindField(apObjInField.Name) > 0 Then
                                ' DIMENSION 1 scales a length and DIMENSION 2 scales an area; any
                                ' other value leaves the field untouched.
                                If Val(strDimension) = 1 Then
                                    'Convert to feet: can be converted to miles
                                    strExpression = "[" & strSourceField & "] * " & feetPerUnit.ToString(System.Globalization.CultureInfo.InvariantCulture)
                                    variables1 = New VarArray
                                    variables1.Add(pFeatureClass)
                                    variables1.Add(apObjInField.Name)
                                    variables1.Add(strExpression)
                                    ' CalculateField receives the feature class, the target field
                                    ' name and the expression, in that order.
                                    pGeoprocessor.Execute("CalculateField_management", variables1, Nothing)
                                End If
                                If Val(strDimension) = 2 Then
                                    'Convert to square miles: can be converted to square kilometers
                                    strExpression = "[" & strSourceField & "] * " & squiremilesPerUnit.ToString(System.Globalization.CultureInfo.InvariantCulture)
                                    variables1 = New VarArray
                                    variables1.Add(pFeatureClass)
                                    variables1.Add(apObjInField.Name)
                                    variables1.Add(strExpression)
                                    pGeoprocessor.Execute("CalculateField_management", variables1, Nothing)
                                End If

                            End If
                        Next
                    End If

                Next

                pGeoprocessor.AddOutputsToMap = saveoption
                ' This gets the domain code whose description matches the chosen text, for storage
                ' in PROJUNIT.
                retValuecode = HMSFunctions.ReturnCodedValueDomainCode2(UnitsDomain, HMSUnitSelectionForms.UnitSelectionForm.cboUnits.Text)

                ' Only the first BasinHeader row is updated; if the table has no rows, nothing is
                ' written.
                aCursor = pTable.Search(Nothing, False)
                atableRow = aCursor.NextRow
                If atableRow IsNot Nothing Then
                    ' Editing starts on the workspace that holds the BasinHeader table.
                    ApConfigWork.Editor.StartEditing(CType(pTable, IDataset).Workspace)
                    ApConfigWork.Editor.StartOperation()
                    fldIDX = pTable.FindField("PROJUNIT")
                    If fldIDX >= 0 Then
                        atableRow.Value(fldIDX) = retValuecode
                    End If
                    ' The row is stored inside an edit operation, and StopEditing(True) saves the
                    ' edits.
                    atableRow.Store()
                    ApConfigWork.Editor.StopOperation("")
                    ApConfigWork.Editor.StopEditing(True)
                End If
                ' The COM cursor is released explicitly so the table is not held open.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aCursor)

            Else
                exMessage = "Map to HMS fields are not defined in the XML."
                Exit Function
            End If
            ' Reaching this point replaces exMessage with the success text, which OnClick then
            ' shows.
            exMessage = m_caption & " successfully completed."
        Catch ex As Exception
            ' The full exception text, including the stack trace, becomes the message OnClick
            ' shows.
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' This refresh runs on every exit, including the early Exit Function paths.
            m_activeview.Refresh()

        End Try

    End Function

End Class
