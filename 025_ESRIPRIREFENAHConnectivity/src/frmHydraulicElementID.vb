''' <summary>
''' Dialog that lists the geo-table layers from the ApLayers passed to its constructor, all
''' preselected, in lstSubElements. It shows the name of the layer tagged HYDRAULIC_ELEMENT_POINT in
''' txtHEP. OK only hides the form. Cancel also clears the shared ApConfigLANVANEX.FRM_HEID.
''' </summary>
<CLSCompliant(False)> _
Public Class frmHydraulicElementID
    Private m_apLayers As ApFramework.ApLayers
    Private m_helptopic As String = "::/ARCHYDRO_rtf/Hydraulic_Element_ID"
    Public Sub New(ByVal apLayers As ApFramework.ApLayers)
        MyBase.new()

        InitializeComponent()
        m_apLayers = apLayers
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ApConfigLANVANEX.FRM_HEID = Nothing
        Me.Hide()
    End Sub

    Private Sub frmHydraulicElementID_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any exception is swallowed, so the list and text box can be left partly filled.
        Try
            ' Fill subelement tables and hep layer
            Dim pLayer As ApFramework.ApLayer
            Dim iRow As Integer

            For Each pLayer In (m_apLayers.Values)
                If (pLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApGeoTable) Then        'public
                    ' Names equal to NULL, ignoring case and surrounding spaces, are skipped and
                    ' do not advance iRow.
                    If (Trim(UCase(pLayer.Name)) <> "NULL") Then
                        lstSubElements.Items.Add(pLayer.Name)
                        ' iRow equals the index of the item just added. For example, the second
                        ' listed layer is at index 1.
                        lstSubElements.SetSelected(iRow, True)
                        iRow = iRow + 1
                    End If
                ElseIf (String.Compare(pLayer.TagName, "HYDRAULIC_ELEMENT_POINT", True) = 0) Then         'public
                    ' hep layer
                    txtHEP.Text = pLayer.Name
                End If
            Next pLayer

        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ApFramework.ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfigLANVANEX.helpFileName, m_helptopic, "")
    End Sub
End Class
