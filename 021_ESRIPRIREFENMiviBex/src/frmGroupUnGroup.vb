' Written for the build: the Group/Ungroup Sources dialog (its files are not in the tree). GroupUngroup shows it
' modally once the configured connection opens. It lists the sources (the stored SelectSources query) and the
' groups (tables GroupName(GROUP_ID, GROUP_NAME) and GroupIDRef(GROUP_ID, SOURCE_ID), as the deposition commands
' read them), makes a group of the selected sources and removes the selected group.
Imports System.Data.OleDb
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' Every handler opens its own short-lived connection through OpenConnection and closes it before
''' returning, so no connection stays open while the dialog waits. m_sources and m_groups map each
''' displayed name to its database ID, and each list box shows exactly their keys. This is why a
''' selected item can be used directly as a lookup key. Load fills the sources once and then calls
''' LoadGroups. Group and Ungroup write to the database and then call LoadGroups again, so the group
''' list and its IDs match the tables. Choosing a group reads its member rows and highlights those
''' sources.
''' </summary>
Public Class frmGroupUnGroup
    Inherits System.Windows.Forms.Form

    Friend WithEvents lbSources As New ListBox With {.Location = New Point(8, 24), .Size = New Size(200, 230), .SelectionMode = SelectionMode.MultiExtended}
    Friend WithEvents lbGroups As New ListBox With {.Location = New Point(220, 24), .Size = New Size(200, 200)}
    Friend WithEvents txtGroupName As New TextBox With {.Location = New Point(220, 234), .Size = New Size(200, 20)}
    Friend WithEvents btnGroup As New Button With {.Location = New Point(8, 264), .Size = New Size(90, 23), .Text = "Group"}
    Friend WithEvents btnUngroup As New Button With {.Location = New Point(104, 264), .Size = New Size(90, 23), .Text = "Ungroup"}
    Friend WithEvents btnClose As New Button With {.Location = New Point(345, 264), .Size = New Size(75, 23), .Text = "Close", .DialogResult = DialogResult.Cancel}
    ''' <summary>
    ''' Keys are trimmed names in sorted order; if two rows share a trimmed name, only the ID of the
    ''' later row is kept and the name is listed once.
    ''' </summary>
    Private m_sources As New SortedList   ' name -> SOURCE_ID
    Private m_groups As New SortedList    ' name -> GROUP_ID

    Public Sub New()
        Me.Text = "Group/Ungroup Sources"
        Me.ClientSize = New Size(430, 296)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.CancelButton = btnClose
        Me.Controls.AddRange(New Control() {New Label With {.Text = "Sources", .Location = New Point(8, 6), .AutoSize = True},
                                            New Label With {.Text = "Groups", .Location = New Point(220, 6), .AutoSize = True},
                                            lbSources, lbGroups, txtGroupName, btnGroup, btnUngroup, btnClose})
    End Sub

    ''' <summary>
    ''' The connection string is the ConnectionString parameter of the MiviBex function in the
    ''' configured node. If it is empty or wrong, Open throws, and the handler that called this
    ''' shows the error in its message box.
    ''' </summary>
    Private Function OpenConnection() As OleDbConnection
        Dim conn As New OleDbConnection(ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(ApConfigIXDEZO.XML_CONFIG), "MiviBex", "ConnectionString", "", ""))
        conn.Open()
        Return conn
    End Function

    Private Sub frmGroupUnGroup_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            Using conn As OleDbConnection = OpenConnection()
                m_sources.Clear()
                lbSources.Items.Clear()
                Dim sql As String = ApConfigIXDEZO.GetSQLQuery(ApConfigIXDEZO.SQLQueryTable, ApConfigIXDEZO.K_QUERY_SOURCE)
                Using reader As OleDbDataReader = New OleDbCommand(sql, conn).ExecuteReader()
                    While reader.Read()
                        ' Column 0 is taken as SOURCE_ID and column 1 as the name, so the stored
                        ' query must return them in that order.
                        m_sources(Trim(CStr(reader.GetValue(1)))) = CLng(reader.GetValue(0))
                    End While
                End Using
                For Each name As String In m_sources.Keys
                    lbSources.Items.Add(name)
                Next
            End Using
            ' If LoadGroups fails, the exception reaches the same message box, and the sources
            ' list stays filled.
            LoadGroups()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' This has no Try of its own; each caller wraps it, so a database error surfaces there.
    ''' </summary>
    Private Sub LoadGroups()
        m_groups.Clear()
        lbGroups.Items.Clear()
        Using conn As OleDbConnection = OpenConnection()
            Using reader As OleDbDataReader = New OleDbCommand("SELECT GROUP_ID, GROUP_NAME FROM GroupName", conn).ExecuteReader()
                While reader.Read()
                    m_groups(Trim(CStr(reader.GetValue(1)))) = CLng(reader.GetValue(0))
                End While
            End Using
        End Using
        For Each name As String In m_groups.Keys
            lbGroups.Items.Add(name)
        Next
    End Sub

    ''' <summary>Shows the members of the chosen group selected in the source list.</summary>
    Private Sub lbGroups_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lbGroups.SelectedIndexChanged
        If lbGroups.SelectedItem Is Nothing Then Exit Sub
        txtGroupName.Text = CStr(lbGroups.SelectedItem)
        ' Clearing first means only the chosen group's members end up highlighted.
        lbSources.ClearSelected()
        Try
            Using conn As OleDbConnection = OpenConnection()
                Dim cmd As New OleDbCommand("SELECT SOURCE_ID FROM GroupIDRef WHERE GROUP_ID = ?", conn)
                cmd.Parameters.AddWithValue("@GROUP_ID", m_groups(lbGroups.SelectedItem))
                Using reader As OleDbDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        ' Values were stored as Long, and IndexOfValue compares boxed values with
                        ' Equals, so the CLng is needed for a match. Member IDs that the source
                        ' query did not return give -1 and are skipped.
                        Dim i As Integer = m_sources.IndexOfValue(CLng(reader.GetValue(0)))
                        If i >= 0 Then lbSources.SetSelected(lbSources.Items.IndexOf(m_sources.GetKey(i)), True)
                    End While
                End Using
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try
    End Sub

    ''' <summary>Makes a group of the selected sources under the typed name (a new GROUP_ID: the largest plus one).</summary>
    Private Sub btnGroup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGroup.Click
        Dim groupName As String = Trim(txtGroupName.Text)
        If groupName = "" OrElse lbSources.SelectedItems.Count = 0 Then
            MsgBox("Select the sources and type the name of the group.", MsgBoxStyle.OkOnly, Me.Text)
            Exit Sub
        End If
        ' Only names already loaded into m_groups are checked.
        If m_groups.ContainsKey(groupName) Then
            MsgBox("The group " & groupName & " already exists.", MsgBoxStyle.OkOnly, Me.Text)
            Exit Sub
        End If
        Try
            Using conn As OleDbConnection = OpenConnection()
                Dim maxID As Object = New OleDbCommand("SELECT MAX(GROUP_ID) FROM GroupName", conn).ExecuteScalar()
                ' MAX over an empty table returns DBNull, which IsNumeric rejects, so the first
                ' group gets ID 1; if the largest is 7, the new group gets 8.
                Dim groupID As Long = If(IsNumeric(maxID), CLng(maxID) + 1, 1)
                Dim cmd As New OleDbCommand("INSERT INTO GroupName (GROUP_ID, GROUP_NAME) VALUES (?, ?)", conn)
                cmd.Parameters.AddWithValue("@GROUP_ID", groupID)
                cmd.Parameters.AddWithValue("@GROUP_NAME", groupName)
                cmd.ExecuteNonQuery()
                For Each name As Object In lbSources.SelectedItems
                    cmd = New OleDbCommand("INSERT INTO GroupIDRef (GROUP_ID, SOURCE_ID) VALUES (?, ?)", conn)
                    cmd.Parameters.AddWithValue("@GROUP_ID", groupID)
                    ' Each selected item is a key of m_sources, which turns the shown name back
                    ' into its SOURCE_ID.
                    cmd.Parameters.AddWithValue("@SOURCE_ID", m_sources(name))
                    cmd.ExecuteNonQuery()
                Next
            End Using
            ' Reloading lists the new group and puts its ID in m_groups for later selection or
            ' removal.
            LoadGroups()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try
    End Sub

    ''' <summary>Removes the chosen group and its member list; the sources stay.</summary>
    Private Sub btnUngroup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUngroup.Click
        If lbGroups.SelectedItem Is Nothing Then Exit Sub
        Try
            Using conn As OleDbConnection = OpenConnection()
                ' The member rows are deleted first, so if the second delete fails, no GroupIDRef
                ' row is left pointing at a removed GroupName row.
                For Each sql As String In New String() {"DELETE FROM GroupIDRef WHERE GROUP_ID = ?", "DELETE FROM GroupName WHERE GROUP_ID = ?"}
                    Dim cmd As New OleDbCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@GROUP_ID", m_groups(lbGroups.SelectedItem))
                    cmd.ExecuteNonQuery()
                Next
            End Using
            ' The box still held the removed group's name from the selection handler.
            txtGroupName.Text = ""
            LoadGroups()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try
    End Sub
End Class
