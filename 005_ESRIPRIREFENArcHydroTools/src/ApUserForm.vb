' Written for this part: ApUserForm, the custom input form its commands hand to FindApLayers, is
' not in the tree. Plain form on ApPlainForm (one drop-down per input layer, one text box per
' output layer) with the custom text and AM/PM choice its callers read.
Imports System.Windows.Forms
Public Class ApUserForm
    Inherits ApPlainForm
    Friend txtCust As TextBox = AddOption("txtCust", New TextBox, "Custom text")
    Friend rbAM As RadioButton = AddOption("rbAM", New RadioButton With {.Checked = True}, "AM")
    Friend rbPM As RadioButton = AddOption("rbPM", New RadioButton, "PM")
End Class
