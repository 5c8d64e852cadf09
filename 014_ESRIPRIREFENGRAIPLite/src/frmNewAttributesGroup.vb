' Dialog that checks the input for a new attributes group, then hides itself so the caller can
' read the outcome. The caller calls init first, which stores the hashtable of existing groups
' used by the name check. Clicking Create clears bCancelled only after both checks pass. Cancel
' leaves it True.
Imports System.Collections
Imports ESRI.PRIREFEN.ApFramework
Public Class frmNewAttributesGroup

    ''' <summary>
    ''' Stays True unless Create passes validation, so closing the form any other way reads as a
    ''' cancel.
    ''' </summary>
    Public bCancelled As Boolean = True ' form result
    Public m_htAttributes As Hashtable 'to hold the attributes hierarchy lists

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            bCancelled = True
            Me.Hide()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Always returns True, even when PopulateProperties or the assignment throws.
    ''' </summary>
    Function init(ByVal pApProgMgrIn As ApProgworkMgr, ByVal pWKSTarget As ESRI.ArcGIS.Geodatabase.IWorkspace, ByRef m_lRoads As GLRoads, ByRef htAttributes As Hashtable, ByRef sMsg As String) As Boolean
        Try
            PopulateProperties(m_lRoads)
            m_htAttributes = htAttributes

        Catch ex As Exception

        End Try
        Return True
    End Function

    Sub PopulateProperties(ByRef m_lRoads As GLRoads)
        ' The upper bound is ColumnCount, so the array has one slot more than the grid has
        ' columns.
        Dim vValues(DGVRoads.ColumnCount + 1 - 1)
        Dim iNewRowID As Integer = 0
        Try
            iNewRowID = iNewRowID + 1
        Catch ex As Exception

        End Try
    End Sub

    Private Sub bntCreate_Click(sender As Object, e As EventArgs) Handles bntCreate.Click
        Dim i As Integer = 0
        Dim ColumnIN As Integer = 0
        Dim bPropertyIncluded As Boolean = False
        Try
            ' Checking if at least one property has been included in the new group.
            For i = 0 To DGVRoads.Rows.Count - 1
                ' Column 0 holds the include flag; the loop stops at the first checked row.
                If CBool(DGVRoads.Rows(i).Cells(ColumnIN).Value) Then
                    bPropertyIncluded = True
                    Exit For
                End If
            Next
            If bPropertyIncluded = False Then
                MsgBox("You need to include at least one Property in the new group.",  vbOKOnly, "GRAIPLite")
                Exit Sub
            Else
                ' A non-empty lookup result is taken to mean the group name is already a key in
                ' the existing attributes.
                Dim sValue As String = ApConfigBasic.HashtableGetString(m_htAttributes, txtGroupName.Text, "")
                If sValue <> "" Then
                    MsgBox("Group Name " & txtGroupName.Text & " is already used. Please enter a different Group Name.",  vbOKOnly, "GRAIPLite")
                    Exit Sub
                Else
                    'Continue
                End If
            End If

            bCancelled = False

            Me.Hide() ' return result to ProgMgr
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim sFeatureName As String = "::/GRAIPLite/Create_a_New_Attributes_Group.htm"
        ' Opens the help topic for this dialog from the GRAIPLite.chm file in the application
        ' folder.
        ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath() & "GRAIPLite.chm", sFeatureName, "")
    End Sub
End Class
