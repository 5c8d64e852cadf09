' Adds an ArcMap command that splits subbasin polygons so that none is larger than a maximum area,
' given as a number of flow accumulation cells. OnCreate keeps the application and document, loads
' the configuration and works out the help topic. OnClick checks the saved document and the
' configuration, then SubBasinDivideByMaxAreaWp describes the layers and fields it needs and asks
' the framework to resolve them into real layers, which it hands to SubBasinDivideByMaxAreaWk.
' That method opens an edit session on the subbasin workspace, proposes a default threshold from
' the flow accumulation maximum, shows a threshold dialog and passes the chosen cell count to
' HMSFunctions.SubbasinDivideByMaxCells before it closes the edit session. Errors travel back to
' the click handler as text through the ByRef exMessage.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

<ComClass(SubbasinDivideByMaxArea.ClassId, SubbasinDivideByMaxArea.InterfaceId, SubbasinDivideByMaxArea.EventsId)> _
Public Class SubbasinDivideByMaxArea
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "14a7b6e8-18b7-426a-8528-d4392b5ed49b"
    Public Const InterfaceId As String = "fc5c5a91-d325-497a-a195-8d43722db8e9"
    Public Const EventsId As String = "14d76bba-6d0a-4ed8-aeb6-c2a6cff437a7"
#End Region


    'A class member to hold the application object
    Private m_app As IApplication

    'A class member to hold the editors object
    Private m_editor As IEditor


    'A class member to hold the MxDocument object
    Private m_doc As IMxDocument

    ''' <summary>
    ''' The map is read again from the focus map on each click and supplies the map name parameter
    ''' for the layer dialog.
    ''' </summary>
    Private m_map As IMap

    ' A class member to hold the Cursor

    Private m_mousecursor As IMouseCursor

    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' This help topic is read from the configuration in OnCreate, and it also becomes the anchor
    ''' of the help link built for the parameter dialog.
    ''' </summary>
    Private m_helpTopic As String


    'object that represents the general utils library with general util functions
    Private m_utilsGen As New ApFramework.ApUtilsGen
    ''' <summary>
    ''' This COM registration hook adds the class to the ArcMap commands category under the key it
    ''' receives.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Any exception in OnCreate is caught and ignored, so the command still loads with
            ' whatever was set before the failure, for example with no help topic or mouse cursor.
            m_app = hook
            m_doc = m_app.Document


            m_category = HMSConfig.ToolsCategory
            m_caption = ("Subbasin Divide by Maximum Area")
            m_message = ("Subbasin Divide by Maximum Area")
            m_name = m_category & "_" & m_caption
            m_toolTip = m_caption

            'create the progmanager and read the config file
            ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
            m_helpFile = ApConfig.helpFileName
            'the help
            m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "Subbasin Divide by Maximum Area", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lFuncParamHelpTopic), "", "")
            ' An empty help topic falls back to the caption.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            m_mousecursor = New MouseCursor

        Catch ex As Exception

        End Try
    End Sub


    Public Overrides Sub OnClick()
        Try
            Dim exMessage As String

            ' The document and focus map are read again on every click, because the user may have
            ' switched documents or maps since OnCreate ran.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap


            exMessage = ""
            ' Checks whether the mxd is saved after adding a grid
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                exMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            'checks the existing of the geohms.xml
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                exMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            'show the mouse cursor during the operation
            m_mousecursor.SetCursor(2)
            ' All later errors come back through exMessage and not as exceptions. The success text
            ' that SubBasinDivideByMaxAreaWk returns is not passed up, so a successful run shows
            ' no message.
            SubBasinDivideByMaxAreaWp(exMessage)

            If exMessage <> "" Then
                ' A user cancel comes back as the numeric text of
                ' ModelFunctionResult.UserCanceled, and that value is not shown to the user.
                If exMessage <> CStr(ModelFunctionResult.UserCanceled) Then MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
            End If

            Exit Sub

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' The request is built from the Subbasin feature layer with five fields attached, the flow
    ''' direction, flow accumulation and stream link grids, the project point and river feature
    ''' layers, and a set of dialog parameters. The framework then resolves all of these into real
    ''' layers.
    ''' </summary>
    Private Sub SubBasinDivideByMaxAreaWp(ByRef exMessage As String)
        Try
            Dim apLayers As New ApLayers
            'in this function we have to collect all the layers that we want to generate
            Dim apLayer As ApLayer
            Dim apFields As ApFields
            Dim apField As ApField

            'the subbasin first (out)
            apLayer = apLayers.Create("Subbasin", True, ApLayer.ApLayerType.eFcLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            ' Each field is stored in the layer's field collection under its TagName. Four of the
            ' fields are integers and DATETIME is a string.
            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.eFieldForceAppend, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("HIDORG", ApField.ApFieldMustExist.eFieldForceAppend, esriFieldType.esriFieldTypeInteger, "HIDORG", "HIDORG", 8, 0, "HIDORG", 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("HIDNEW", ApField.ApFieldMustExist.eFieldForceAppend, esriFieldType.esriFieldTypeInteger, "HIDNEW", "HIDNEW", 8, 0, "HIDNEW", 1)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("STATUS", ApField.ApFieldMustExist.eFieldForceAppend, esriFieldType.esriFieldTypeInteger, "STATUS", "STATUS", 4, 0, "STATUS", 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DATETIME", ApField.ApFieldMustExist.eFieldForceAppend, esriFieldType.esriFieldTypeString, "DATETIME", "DATETIME", 24, 0, "DATETIME", 1)
            apFields.Add(apField, apField.TagName)

            'add it to the enviroment
            apLayers.Add(apLayer, apLayer.TagName)

            apLayer = apLayers.Create("FlowDirGrid", True, ApLayer.ApLayerType.eGridLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("FlowAccGrid", True, ApLayer.ApLayerType.eGridLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("StreamLink", True, ApLayer.ApLayerType.eGridLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.eFcLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("River", True, ApLayer.ApLayerType.eFcLayer)
            apLayers.Add(apLayer, apLayer.TagName)

            'define on the dialog the paramters that we want to show
            Dim alsParamNames As New ApFramework.dCollection
            ' Each dialog parameter value is keyed by a resource string, so the framework can look
            ' up the tool name, help link, help topic, debug level, map name and configuration
            ' node by key.
            alsParamNames.Add(Caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lFuncParamToolname))
            ' The help link is the application path, then the help file, then ::/ and the page,
            ' then # and the topic with spaces turned into underscores. A topic of Subbasin Divide
            ' by Maximum Area gives the anchor Subbasin_Divide_by_Maximum_Area.
            alsParamNames.Add(ApConfig.AppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lFuncParamHelpFile))
            alsParamNames.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lFuncParamHelpTopic))
            alsParamNames.Add(ApConfigBasic.ProgDebugLevel, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lFuncParamDebugLevel))
            alsParamNames.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lFuncParamMapName))
            alsParamNames.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lFuncParamConfigNodeName))

            Dim newApLayers As ApLayers
            ' The returned collection holds the resolved ApLayers at index 0 and an ApError at
            ' index 1. A Nothing collection means no input/output definition could be obtained.
            alsParamNames = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, alsParamNames)
            'get the processing layers from the paramter collection
            If alsParamNames Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Sub
            Else
                newApLayers = CType(alsParamNames.GetValue(0), ApLayers)

                ' If neither layers nor an error come back, exMessage stays empty and the run ends
                ' without any message.
                If newApLayers Is Nothing Then
                    Dim apError As ApError
                    apError = CType(alsParamNames.GetValue(1), ApError)

                    If Not apError Is Nothing Then
                        exMessage = apError.Message
                        Exit Sub
                    End If

                Else
                    SubBasinDivideByMaxAreaWk(newApLayers, exMessage)
                End If
            End If

        Catch ex As Exception
            exMessage = ex.ToString
        End Try
    End Sub


    Public Function SubBasinDivideByMaxAreaWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        Dim pWorkspace As IWorkspace
        Try
            'get the featurelayers
            Dim pSubbasinLayer As ApLayer
            Dim pFlowAccGridLayer As ApLayer
            pSubbasinLayer = apLayers.GetApLayerByTagName("Subbasin")
            pFlowAccGridLayer = apLayers.GetApLayerByTagName("FlowAccGrid")

            Dim pSubBasinFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pBasinFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pBasinDataSet As IDataset
            pBasinFeatureLayer = CType(pSubbasinLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            pSubBasinFClass = pBasinFeatureLayer.FeatureClass
            pBasinDataSet = CType(pSubBasinFClass, ESRI.ArcGIS.Geodatabase.IDataset)
            pWorkspace = pBasinDataSet.Workspace
            ' The edit session starts before the dialog appears, so each exit below closes it:
            ' with False to discard on cancel or error, and with True after processing.
            ApConfig.startEditor(pWorkspace, Nothing)


            Dim pRaster As ESRI.ArcGIS.Carto.IRasterLayer
            Dim pRasterDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset

            pRaster = CType(pFlowAccGridLayer.pLayer, ESRI.ArcGIS.Carto.IRasterLayer)
            pRasterDataset = CType(pRaster.Raster, ESRI.ArcGIS.Geodatabase.IGeoDataset)

            'get the max value of the flow accumulation from the statistics
            Dim threshold As Long
            Dim meanCellSize As Double
            ' Both raster helpers report problems through exMessage. If no statistics object comes
            ' back, MaxThreshold stays at 0 and the default ratio below falls back to 0.01.
            meanCellSize = RasterHelper.GetMeanCellSize(pRasterDataset, exMessage)
            Dim rastStatics As IRasterStatistics
            Dim MaxThreshold As Double
            rastStatics = RasterHelper.GetRasterStatistics(pRasterDataset, exMessage)

            If Not rastStatics Is Nothing Then MaxThreshold = rastStatics.Maximum
            Dim spRef As ISpatialReference
            spRef = pRasterDataset.SpatialReference


            Dim thrf As frmStreamThreshold
            'set a default threshold ratio
            Dim defaultThreshold As Double

            ' HMSThresholdForms.ThresholdForm is a single shared slot, so any threshold form
            ' already in it is closed before the new form takes its place.
            If Not HMSThresholdForms.ThresholdForm Is Nothing Then
                HMSThresholdForms.ThresholdForm.Close()
            End If
            ' The default ratio is 1.5 times the project threshold stored on the Subbasin layer,
            ' divided by the maximum flow accumulation. For example, a threshold of 1000 and a
            ' maximum of 100000 give 0.015, so the dialog opens at 100000 × 0.015 = 1500 cells. If
            ' the threshold or the maximum is not positive, or the tag is not numeric, the ratio
            ' is 0.01.
            Dim subThresholdstr As String = pSubbasinLayer.GetTagValue("Threshold")
            If IsNumeric(subThresholdstr) Then
                If CLng(subThresholdstr) > 0 AndAlso MaxThreshold > 0 Then
                    defaultThreshold = CLng(subThresholdstr) * 1.5 / MaxThreshold
                Else
                    defaultThreshold = 0.01
                End If
            Else
                defaultThreshold = 0.01
            End If
            thrf = New frmStreamThreshold(spRef, MaxThreshold * defaultThreshold, defaultThreshold, meanCellSize)
            thrf.lblHeader.Text = "Specify Maximum Subbasin Area"
            thrf.Text = m_caption
            ' The tooltip is set only when the layer has a threshold tag, because the text quotes
            ' that value.
            If subThresholdstr <> "" Then thrf.tltpHeader.SetToolTip(thrf.lblHeader, "Head Subbasins beyond the most upstream river point will not be split!" & vbNewLine & "Use a value greater than the project threshold (" & subThresholdstr & ").")

            HMSThresholdForms.ThresholdForm = thrf

            HMSThresholdForms.ThresholdForm.ShowDialog()

            ' A Nothing slot after the dialog closes is treated as a cancel. The edit session is
            ' then discarded and an empty string is returned.
            If (HMSThresholdForms.ThresholdForm Is Nothing) Then
                ApConfig.stopEditor(pWorkspace, False, "")
                Return ""
            Else
                ' With Option Strict off, the text box value is converted to Long on assignment.
                ' Text that cannot be converted throws, which lands in the Catch and discards the
                ' edits.
                threshold = HMSThresholdForms.ThresholdForm.txtNumberofCells.Text
            End If

            'call the utils for processing
            If IsNumeric(threshold) Then
                m_mousecursor.SetCursor(2)
                ' The split's result replaces any earlier messages from the raster helpers, and an
                ' empty result counts as success below.
                exMessage = HMSFunctions.SubbasinDivideByMaxCells(apLayers, m_app, threshold, m_caption)
            End If
            'stop the editing
            ApConfig.stopEditor(pWorkspace, True, "")

            If exMessage = "" Then
                Return "Splitting subbasins to limit maximum area successfully completed!"
            Else
                Return exMessage
            End If
        Catch ex As Exception
            ' On an exception the edits are discarded, and the exception text is both stored in
            ' exMessage and returned.
            ApConfig.stopEditor(pWorkspace, False, "")
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Every exit passes through this block, which pumps pending window messages and forces
            ' a garbage collection. Waiting for finalizers lets COM wrappers created during
            ' processing be released before control goes back to ArcMap.
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try

    End Function

End Class
