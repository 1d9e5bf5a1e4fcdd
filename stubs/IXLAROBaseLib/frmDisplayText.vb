' Stand-in (replacement) for the maker's base library: a window showing a (long) text.

Public Class frmDisplayText
    Inherits Form

    Private txtDisplayText As New TextBox With {.Name = "txtDisplayText", .Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False}

    Public Sub New()
        Name = "frmDisplayText"
        Text = "Info"
        ClientSize = New Size(700, 450)
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(txtDisplayText)
    End Sub

    Public Sub SetDisplayText(strText As String)
        txtDisplayText.Text = strText
    End Sub
End Class
