' Stand-in (replacement) for the maker's base library: the SQL Server login dialog and the values entered there.

Public Class clsLogIn

    ''' <summary>SQLSrvOrWinAuth: SQL or Windows authentication, box preset by the blnTrusted argument;
    ''' SqlAuth: SQL authentication only (no box); IXLAROBaseLib_IsTrustedConnection: both, box preset by this
    ''' object's TrustedConnection.</summary>
    Public Enum AuthentModeEnum
        SQLSrvOrWinAuth = 0
        SqlAuth = 1
        IXLAROBaseLib_IsTrustedConnection = 2
    End Enum

    Public Property ServerAddress As String = ""
    Public Property UsrName As String = ""
    Public Property PWD As String = ""
    Public Property TrustedConnection As Boolean = False
    Public Property DlgResult As clsEnums.DialogResultEnum = clsEnums.DialogResultEnum.Cancel

    ''' <summary>Modal login dialog frmLogIn (txtServer, txtUsrName, txtPwd, cbxTrusted, btnOK, btnCancel). OK takes the
    ''' entered values into this object. The server field is read-only unless blnServerEditable.</summary>
    Public Function ShowLogInDlg(Optional prompt As String = "", Optional severNm As String = "", Optional strUsrName As String = "", Optional blnTrusted As Boolean = False,
                                 Optional Auth As AuthentModeEnum = AuthentModeEnum.SQLSrvOrWinAuth, Optional blnServerEditable As Boolean = True) As DialogResult
        Using frm = clsToolsDiv.NewDialog("frmLogIn", "SQL-Server-Anmeldung", prompt, 195)
            Dim txtServer = clsToolsDiv.AddTextField(frm, "txtServer", "Server (,Port):", 50, severNm)
            Dim txtUsrName = clsToolsDiv.AddTextField(frm, "txtUsrName", "Login-Name:", 78, strUsrName)
            Dim txtPwd = clsToolsDiv.AddTextField(frm, "txtPwd", "Kennwort:", 106, "")
            Dim cbxTrusted As New CheckBox With {.Name = "cbxTrusted", .Text = "Windows-Authentifizierung", .Location = New Point(130, 132), .Size = New Size(280, 22),
                                                 .Visible = Auth <> AuthentModeEnum.SqlAuth}
            AddHandler cbxTrusted.CheckedChanged, Sub()
                                                      txtUsrName.Enabled = Not cbxTrusted.Checked
                                                      txtPwd.Enabled = Not cbxTrusted.Checked
                                                  End Sub
            cbxTrusted.Checked = Auth <> AuthentModeEnum.SqlAuth AndAlso If(Auth = AuthentModeEnum.IXLAROBaseLib_IsTrustedConnection, TrustedConnection, blnTrusted)
            txtServer.ReadOnly = Not blnServerEditable
            txtPwd.PasswordChar = "*"c
            frm.Controls.Add(cbxTrusted)
            frm.ActiveControl = If(txtServer.Text = "", txtServer, txtUsrName)

            Dim eRet = frm.ShowDialog()
            If eRet = DialogResult.OK Then
                ServerAddress = txtServer.Text.Trim()
                UsrName = txtUsrName.Text.Trim()
                PWD = txtPwd.Text
                TrustedConnection = cbxTrusted.Checked
                DlgResult = clsEnums.DialogResultEnum.Ok
            Else
                DlgResult = clsEnums.DialogResultEnum.Cancel
            End If
            Return eRet
        End Using
    End Function

    ''' <summary>A SqlConnection (not opened) to ServerAddress with the entered login or Windows authentication.</summary>
    Public Function CreateConnectionSql() As SqlClient.SqlConnection
        Dim csb As New SqlClient.SqlConnectionStringBuilder With {.DataSource = ServerAddress}
        If TrustedConnection Then
            csb.IntegratedSecurity = True
        Else
            csb.UserID = UsrName
            csb.Password = PWD
        End If
        Return New SqlClient.SqlConnection(csb.ConnectionString)
    End Function

    ''' <summary>Opens and closes a test connection; on failure shows the reason and returns False.</summary>
    Public Function TestLoginIsValidByConnection() As Boolean
        Try
            Using cnn = CreateConnectionSql()
                cnn.Open()
            End Using
            Return True
        Catch ex As Exception
            MsgBox("Die Anmeldung am SQL-Server " & ServerAddress & " ist fehlgeschlagen:" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "SQL-Server-Anmeldung")
            Return False
        End Try
    End Function
End Class
