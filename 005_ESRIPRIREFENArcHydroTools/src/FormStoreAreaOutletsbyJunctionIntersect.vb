' Written for this part from its caller (CmdStoreAreaOutletsByJunctionIntersect.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormStoreAreaOutletsbyJunctionIntersect
    Inherits ApPlainForm
    Friend txtSearchTolerance As TextBox = AddOption("txtSearchTolerance", New TextBox With {.Text = "0"}, "Search tolerance")
    Friend cboToleranceUnits As ComboBox = AddOption("cboToleranceUnits", New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}, "Tolerance units")
    Friend chkJunctionInArea As CheckBox = AddOption("chkJunctionInArea", New CheckBox, "Junction must be in area")
    Friend chkNearAreaBoundary As CheckBox = AddOption("chkNearAreaBoundary", New CheckBox, "Junction must be near the area boundary")
    Friend chkUpDownLengths As CheckBox = AddOption("chkUpDownLengths", New CheckBox, "Check upstream/downstream lengths")
    Friend chkLengthInArea As CheckBox = AddOption("chkLengthInArea", New CheckBox, "Check length within area")
    Public Sub New()
        Me.Text = "Store Area Outlets by Junction Intersect"
        cboToleranceUnits.Items.AddRange(New Object() {"Feet", "Meters", "Unknown"})
        cboToleranceUnits.SelectedIndex = 0
    End Sub
End Class
