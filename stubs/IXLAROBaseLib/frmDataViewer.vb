' Stand-in (replacement) for the maker's base library: a window showing a DataTable in a read-only grid.

Public Class frmDataViewer
    Inherits Form

    Public lblInfoText As New Label With {.Name = "lblInfoText", .Dock = DockStyle.Top, .Height = 40}
    Public dgv1 As New DataGridView With {.Name = "dgv1", .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False}

    Public Sub New()
        Name = "frmDataViewer"
        Text = "Daten"
        ClientSize = New Size(800, 500)
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(dgv1)
        Controls.Add(lblInfoText)
    End Sub

    Public Property TextInWindowTitle As String
        Get
            Return Text
        End Get
        Set(value As String)
            Text = value
        End Set
    End Property

    Public Property InfoText As String
        Get
            Return lblInfoText.Text
        End Get
        Set(value As String)
            lblInfoText.Text = value
        End Set
    End Property

    ''' <summary>Shows tbl in the grid and the window as eMode says (default: non-modal; NoShow leaves it hidden).</summary>
    Public Sub SetDataGridDataSource(tbl As DataTable, Optional eMode As clsEnums.ShowFormMode = clsEnums.ShowFormMode.Show)
        dgv1.DataSource = tbl
        Select Case eMode
            Case clsEnums.ShowFormMode.Show : Show()
            Case clsEnums.ShowFormMode.ShowAsDialog : ShowDialog()
        End Select
    End Sub

    Public Sub AutoSizeDataGridColums()
        clsDataGrid.AutoResizeColumsOnMinMaxWidth(dgv1)
    End Sub
End Class
