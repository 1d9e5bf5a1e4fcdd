' Stand-in (replacement) for the maker's base library: DataGridView helpers.

Public Class clsDataGrid

    Public Enum DataGridViewCellStyleEnum
        Standard = 0
        ColorRowAccordingOddEven = 1
    End Enum

    ''' <summary>Cell font (strFontName / sngFontSize, "" / -1 keep the grid's), no wrapping; ColorRowAccordingOddEven
    ''' gives every second row a light blue background.</summary>
    Public Shared Sub ApplyDefaultCellStyle(dgv As DataGridView, Optional eStyle As DataGridViewCellStyleEnum = DataGridViewCellStyleEnum.Standard,
                                            Optional strFontName As String = "", Optional sngFontSize As Single = -1)
        If strFontName <> "" OrElse sngFontSize > 0 Then
            dgv.DefaultCellStyle.Font = New Font(If(strFontName = "", dgv.Font.FontFamily.Name, strFontName), If(sngFontSize > 0, sngFontSize, dgv.Font.Size))
        End If
        dgv.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        If eStyle = DataGridViewCellStyleEnum.ColorRowAccordingOddEven Then dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
    End Sub

    ''' <summary>Sizes each column by eMode, then keeps its width between intMinWidth and intMaxWidth.</summary>
    Public Shared Sub AutoResizeColumsOnMinMaxWidth(dgv As DataGridView, Optional eMode As DataGridViewAutoSizeColumnMode = DataGridViewAutoSizeColumnMode.AllCells,
                                                    Optional intMinWidth As Integer = 50, Optional intMaxWidth As Integer = 300)
        For Each col As DataGridViewColumn In dgv.Columns
            dgv.AutoResizeColumn(col.Index, eMode)
            col.Width = Math.Max(intMinWidth, Math.Min(intMaxWidth, col.Width))
        Next
    End Sub

    ''' <summary>Sets the display format (e.g. "0.0%") of the named columns (";"-separated); absent ones are skipped.</summary>
    Public Shared Sub SetColumnsFormat(dgv As DataGridView, strColumnNames As String, strFormat As String)
        For Each strName In clsString.ValueListStringToList(strColumnNames)
            If dgv.Columns.Contains(strName) Then dgv.Columns(strName).DefaultCellStyle.Format = strFormat
        Next
    End Sub

    ''' <summary>The first selected row, else the current row (Nothing if there is none).</summary>
    Public Shared Function GetSelectedRow(dgv As DataGridView) As DataGridViewRow
        Return If(dgv.SelectedRows.Count > 0, dgv.SelectedRows(0), dgv.CurrentRow)
    End Function

    ''' <summary>The DataTable row behind a grid row bound to a DataTable.</summary>
    Public Shared Function GetDataGridViewRowAsDataTableDataRow(dgvr As DataGridViewRow) As DataRow
        Return CType(dgvr.DataBoundItem, DataRowView).Row
    End Function
End Class
