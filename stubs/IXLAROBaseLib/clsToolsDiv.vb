' Stand-in (replacement) for the maker's base library: miscellaneous tools (value list test, choice and
' password dialogs, Explorer) and the dialog frame shared by its dialogs.

Public Class clsToolsDiv

    ''' <summary>True if objValue equals one of arrValues.</summary>
    Public Shared Function IsAnyValueFromList(objValue As Object, ParamArray arrValues() As Object) As Boolean
        Return arrValues.Any(Function(v) CBool(v = objValue))
    End Function

    ''' <summary>Modal dialog frmValueDlg (lvwValues) listing the pairs of arrValuesAndTexts (value, text, value, text, ...).
    ''' Returns the value of the chosen row (double click or OK), objAbortValue on cancel or without a choice.
    ''' objPreselect selects the row with that value; blnShowValues adds a column with the values; colOrder
    ''' "0"/"1" sorts by value/text ("" keeps the given order); NoScrollBar sizes the list to all rows.
    ''' A value must come back, so the dialog is always modal, whatever eShowMode says.</summary>
    Public Shared Function GetValueFromDialog(arrValuesAndTexts As Object(), Optional prompt As String = "", Optional title As String = "",
                                              Optional objPreselect As Object = Nothing, Optional blnShowValues As Boolean = False,
                                              Optional objAbortValue As Object = 0, Optional colOrder As String = "",
                                              Optional eShowMode As clsEnums.ShowFormMode = clsEnums.ShowFormMode.ModalDiaolg,
                                              Optional lstvausgwmode As clsWinFrm.ListViewusageMode = clsWinFrm.ListViewusageMode.Standard) As Object
        Dim lstPairs = Enumerable.Range(0, arrValuesAndTexts.Length \ 2).Select(Function(i) New Object() {arrValuesAndTexts(2 * i), arrValuesAndTexts(2 * i + 1)}).ToList()
        If Not String.IsNullOrEmpty(colOrder) Then lstPairs = lstPairs.OrderBy(Function(p) p(CInt(colOrder)), Comparer(Of Object).Default).ToList()
        Dim blnNoScroll = lstvausgwmode = clsWinFrm.ListViewusageMode.NoScrollBar
        Dim lvw As New ListView With {.Name = "lvwValues", .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False,
                                      .Scrollable = Not blnNoScroll, .Location = New Point(10, 50), .Size = New Size(400, 24 + 20 * If(blnNoScroll, lstPairs.Count, Math.Min(lstPairs.Count, 10)))}
        If blnShowValues Then lvw.Columns.Add("Wert", 60)
        lvw.Columns.Add("Eintrag", If(blnShowValues, 315, 375))
        For Each p In lstPairs
            Dim itm = lvw.Items.Add(New ListViewItem(If(blnShowValues, {CStr(p(0)), CStr(p(1))}, {CStr(p(1))})) With {.Tag = p(0)})
            If objPreselect IsNot Nothing AndAlso Object.Equals(p(0), objPreselect) Then itm.Selected = True
        Next
        Using frm = NewDialog("frmValueDlg", title, prompt, lvw.Bottom + 45)
            frm.Controls.Add(lvw)
            AddHandler lvw.DoubleClick, Sub() frm.DialogResult = DialogResult.OK
            If frm.ShowDialog() = DialogResult.OK AndAlso lvw.SelectedItems.Count = 1 Then Return lvw.SelectedItems(0).Tag
            Return objAbortValue
        End Using
    End Function

    ''' <summary>Modal password box frmPwdDlg (txtPwd); the password, or "" on cancel.</summary>
    Public Function GetPwdFromDialog(Optional prompt As String = "Kennwort", Optional title As String = "Kennwort") As String
        Using frm = NewDialog("frmPwdDlg", title, prompt, 130)
            Dim txtPwd = AddTextField(frm, "txtPwd", "Kennwort:", 50, "")
            txtPwd.PasswordChar = "*"c
            Return If(frm.ShowDialog() = DialogResult.OK, txtPwd.Text, "")
        End Using
    End Function

    ''' <summary>Opens the folder in the Windows Explorer. Where there is no explorer.exe the error is displayed.</summary>
    Public Shared Sub ShowWinExplorer(strFolder As String, Optional eWindowStyle As clsEnums.ProcessWindowStyleEnum = clsEnums.ProcessWindowStyleEnum.Normal)
        Try
            Process.Start(New ProcessStartInfo("explorer.exe", """" & strFolder & """") With {.UseShellExecute = False, .WindowStyle = CType(eWindowStyle, ProcessWindowStyle)})
        Catch ex As Exception
            clsErrHandler.DisplayError(ex)
        End Try
    End Sub

    ''' <summary>A fixed dialog named strName, 420 wide: prompt label (lblPrompt) at the top, btnOK and btnCancel at the bottom.</summary>
    Friend Shared Function NewDialog(strName As String, strTitle As String, strPrompt As String, intHeight As Integer) As Form
        Dim frm As New Form With {.Name = strName, .Text = strTitle, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen,
                                  .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False, .ClientSize = New Size(420, intHeight)}
        Dim btnOK As New Button With {.Name = "btnOK", .Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(250, intHeight - 35), .Size = New Size(75, 25)}
        Dim btnCancel As New Button With {.Name = "btnCancel", .Text = "Abbrechen", .DialogResult = DialogResult.Cancel, .Location = New Point(335, intHeight - 35), .Size = New Size(75, 25)}
        frm.Controls.AddRange({New Label With {.Name = "lblPrompt", .Text = strPrompt, .Location = New Point(10, 8), .Size = New Size(400, 36)}, btnOK, btnCancel})
        frm.AcceptButton = btnOK
        frm.CancelButton = btnCancel
        Return frm
    End Function

    ''' <summary>Adds a caption and a text box (named strName) in row y of a NewDialog form.</summary>
    Friend Shared Function AddTextField(frm As Form, strName As String, strCaption As String, y As Integer, strText As String) As TextBox
        Dim txt As New TextBox With {.Name = strName, .Text = strText, .Location = New Point(130, y), .Size = New Size(280, 22)}
        frm.Controls.AddRange({New Label With {.Text = strCaption, .Location = New Point(10, y + 3), .Size = New Size(115, 20)}, txt})
        Return txt
    End Function
End Class
