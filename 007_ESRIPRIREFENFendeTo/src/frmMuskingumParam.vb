' Lets the user pick channel shapes for kinematic wave and Muskingum routing from two coded value
' domains. The constructor stores both domains, and Load fills one combo for each domain that is
' not null, then adds and preselects a "[Current Shape]" entry. OK sets the public m_bok flag and
' only hides the form. Cancel clears the shared HMSMuskingumForms.MuskingumForm reference and
' closes the form.
Imports ESRI.PRIREFEN.ApFramework

Public Class frmMuskingumParam
    Inherits Form

#Region "Class Member Variables"
    Private m_kinematicShapeDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain
    Private m_muskingumShapeDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain
    ''' <summary>
    ''' Reset to False on every Load and set True only by OK, so True means the last showing ended
    ''' with OK.
    ''' </summary>
    Public m_bok As Boolean
    Private m_helptopic As String = "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#Muskingum_Cunge_and_Kinematic_Wave_Parameters"

#End Region

#Region "Class Constructor"
    Public Sub New(ByVal kinematicShapeDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain, _
            ByVal muskingumShapeDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain)
        'Stash the channel shape domains
        m_kinematicShapeDomain = kinematicShapeDomain
        m_muskingumShapeDomain = muskingumShapeDomain

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

#Region "Form Event Handlers"

    ''' <summary>
    ''' Only a close by the user clears the shared reference; closes for other reasons leave it set.
    ''' </summary>
    Private Sub MuskingumParam_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            HMSMuskingumForms.MuskingumForm = Nothing
        End If
    End Sub

    Private Sub MuskingumParam_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim hms As New HMSFunctions

        'Populate the domain combos and set the initial value to [Current Shape] if exists
        With hms
            ' A null domain leaves its combo empty, with no "[Current Shape]" entry added or
            ' selected.
            If (Not (m_kinematicShapeDomain Is Nothing)) Then
                .PopulateComboBoxFromDomain(m_kinematicShapeDomain, cboKinematicShape)
                ' Appended after the domain values and then found by IndexOf, so it becomes the
                ' default selection.
                cboKinematicShape.Items.Add("[Current Shape]")
                cboKinematicShape.SelectedIndex = cboKinematicShape.Items.IndexOf("[Current Shape]")
            End If

            If (Not (m_muskingumShapeDomain Is Nothing)) Then
                .PopulateComboBoxFromDomain(m_muskingumShapeDomain, cboMuskingumShape)
                cboMuskingumShape.Items.Add("[Current Shape]")
                cboMuskingumShape.SelectedIndex = cboMuskingumShape.Items.IndexOf("[Current Shape]")
            End If

        End With

        'Set the flag to false in case the form is cancelled
        m_bok = False

    End Sub
   
#End Region

#Region "Class Properties"
    Public ReadOnly Property KinematicShapeDomain() As ESRI.ArcGIS.Geodatabase.ICodedValueDomain
        Get
            Return m_kinematicShapeDomain
        End Get
    End Property

    Public ReadOnly Property MuskingumShapeDomain() As ESRI.ArcGIS.Geodatabase.ICodedValueDomain
        Get
            Return m_muskingumShapeDomain
        End Get
    End Property
#End Region

#Region "ButtonClicks"
    Private Sub btnCancel_Click_1(ByVal sender As System.Object, _
                                  ByVal e As System.EventArgs) Handles btnCancel.Click
        ' The shared reference is cleared before Close, as FormClosing also does for a close by
        ' the user.
        HMSMuskingumForms.MuskingumForm = Nothing
        ' form closing event will do the rest.
        Me.Close()
    End Sub

    Private Sub btnOK_Click_1(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles btnOK.Click
        m_bok = True
        ' Hiding keeps the form and its combo selections alive to be read afterwards, unlike
        ' Cancel, which closes it.
        Me.Hide()

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles btnHelp.Click

        'Open help file at appropriate topic
        Call ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfig.helpFileName & m_helptopic, "", "")

    End Sub


#End Region
End Class
