' The centroid-method form HMSCentroidMethodForms keeps (its only use): a plain form.
Public Class frmCentroidMethod
    Inherits System.Windows.Forms.Form
End Class
