' Written for this part from its caller (CmdConsolidateAttributes.vb): the form's own file is not
' in the tree. Plain form on ApPlainForm: source and target layers of the focus map, their fields,
' the summary operation, and whether to use the selected set.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' Gathers the settings for summarising attributes from a source layer onto a target layer in the
''' focus map. The constructor lists the map's top-level feature layers in both layer boxes. Picking
''' a layer on either side makes FillFieldList reload that side's field boxes from the layer's
''' feature class. The source choice fills both the source field list and the weight field list. The
''' radio buttons pick the summary operation, with Sum checked by default.
''' </summary>
Public Class FormConsolidateAttributes
    Inherits ApPlainForm
    Friend WithEvents cboSourceFC As ComboBox = AddOption("cboSourceFC", New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}, "Source layer")
    Friend cboSourceField As ComboBox = AddOption("cboSourceField", New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}, "Source field")
    Friend WithEvents cboTargetLayer As ComboBox = AddOption("cboTargetLayer", New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}, "Target layer")
    ''' <summary>
    ''' This box keeps the default editable style, unlike the other lists, so a target field name
    ''' can be typed even if it is not in the list.
    ''' </summary>
    Friend cboTargetField As ComboBox = AddOption("cboTargetField", New ComboBox, "Target field")
    Friend chkUseSelected As CheckBox = AddOption("chkUseSelected", New CheckBox, "Use selected features")
    Friend optSum As RadioButton = AddOption("optSum", New RadioButton With {.Checked = True}, "Sum")
    Friend optMin As RadioButton = AddOption("optMin", New RadioButton, "Minimum")
    Friend optMax As RadioButton = AddOption("optMax", New RadioButton, "Maximum")
    Friend optAverage As RadioButton = AddOption("optAverage", New RadioButton, "Average")
    Friend optCount As RadioButton = AddOption("optCount", New RadioButton, "Count")
    Friend optMedian As RadioButton = AddOption("optMedian", New RadioButton, "Median")
    Friend optMode As RadioButton = AddOption("optMode", New RadioButton, "Mode")
    Friend optStandardDeviation As RadioButton = AddOption("optStandardDeviation", New RadioButton, "Standard deviation")
    Friend optWeightAvg As RadioButton = AddOption("optWeightAvg", New RadioButton, "Weighted average")
    Friend cboWeightedAvgField As ComboBox = AddOption("cboWeightedAvgField", New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}, "Weight field")
    Private m_pMap As IMap

    Public Sub New(ByVal pApp As IApplication)
        Me.Text = "Consolidate Attributes"
        ' The cast throws if the application's document is not an IMxDocument. The map is kept so
        ' that later field lookups search the same map.
        m_pMap = DirectCast(pApp.Document, IMxDocument).FocusMap
        For i As Integer = 0 To m_pMap.LayerCount - 1
            ' Group layers are not IFeatureLayer, so layers nested inside them are never listed.
            If TypeOf m_pMap.Layer(i) Is IFeatureLayer Then
                cboSourceFC.Items.Add(m_pMap.Layer(i).Name)
                cboTargetLayer.Items.Add(m_pMap.Layer(i).Name)
            End If
        Next
    End Sub

    ''' <summary>
    ''' All the given boxes are cleared first. If no feature layer has that name, they stay empty.
    ''' </summary>
    Private Sub FillFieldList(ByVal sLayer As String, ByVal ParamArray cbos() As ComboBox)
        For Each cbo As ComboBox In cbos
            cbo.Items.Clear()
        Next
        For i As Integer = 0 To m_pMap.LayerCount - 1
            If m_pMap.Layer(i).Name = sLayer AndAlso TypeOf m_pMap.Layer(i) Is IFeatureLayer Then
                Dim pFields As ESRI.ArcGIS.Geodatabase.IFields = DirectCast(m_pMap.Layer(i), IFeatureLayer).FeatureClass.Fields
                For j As Integer = 0 To pFields.FieldCount - 1
                    For Each cbo As ComboBox In cbos
                        cbo.Items.Add(pFields.Field(j).Name)
                    Next
                Next
                ' With duplicate layer names, only the first matching feature layer supplies the
                ' fields.
                Exit For
            End If
        Next
    End Sub

    Private Sub cboSourceFC_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboSourceFC.SelectedIndexChanged
        ' The weight field list always shows the source layer's fields, so it is reset whenever
        ' the source changes.
        FillFieldList(cboSourceFC.Text, cboSourceField, cboWeightedAvgField)
    End Sub

    Private Sub cboTargetLayer_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboTargetLayer.SelectedIndexChanged
        FillFieldList(cboTargetLayer.Text, cboTargetField)
    End Sub
End Class
