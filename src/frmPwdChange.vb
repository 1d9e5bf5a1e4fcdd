' Lets a user change a SQL Server login password: the button handler logs in with the typed user
' ID and current password, validates the new password, and passes the open connection to
' clsSqlSrvMgmt.ChangeLoginPassword, coloring the new-password box by the result.
' ServerNameWithPort must be set first, because it becomes the data source.
Imports System.Data.SqlClient
Imports IXLAROBaseLib

<ComClass()>
Public Class frmPwdChange
    Public Property ServerNameWithPort As String = ""

    Private Sub btnChangePwd_Click(sender As Object, e As EventArgs) Handles btnChangePwd.Click
        Dim objConn As SqlConnection = Nothing
        Dim objConnStrBuilder As SqlConnectionStringBuilder

        Try
            objConnStrBuilder = New SqlConnectionStringBuilder
            objConnStrBuilder.DataSource = ServerNameWithPort
            objConnStrBuilder.UserID = txtUserID.Text.Trim
            objConnStrBuilder.Password = txtPwdExist.Text.Trim
            objConn = New SqlConnection(objConnStrBuilder.ConnectionString)
            Try
                ' Opening the connection with the current credentials verifies them before the new
                ' password is checked.
                objConn.Open()
            Catch ex As Exception
                MsgBox("Es konnte keine Anmeldung für das LogIn " & txtUserID.Text.Trim & " hergestellt werden!")
                Exit Sub
            End Try
            If txtPwdNew.Text.Trim = "" Then
                MsgBox("Das neue Kennwort darf nicht leer sein!")
                Exit Sub
            End If
            If Not txtPwdNew.Text.Trim.Equals(txtPwdNew2.Text.Trim) Then
                MsgBox("Das wiederholte Passwort ist nicht identisch!")
                Exit Sub
            End If

            Dim objSql As New clsSqlSrvMgmt
            Dim bolRetVal As Boolean
            ' All inputs are trimmed, so surrounding spaces never reach the new password.
            bolRetVal = objSql.ChangeLoginPassword(objConn, txtUserID.Text.Trim, txtPwdNew.Text.Trim, txtPwdExist.Text.Trim)
            If bolRetVal Then
                MsgBox("Passwort erfolgreich geändert.")
                txtPwdNew.BackColor = Color.YellowGreen
            Else
                MsgBox("Passwort konnte NICHT geändert werden.", MsgBoxStyle.Exclamation)
                txtPwdNew.BackColor = Color.OrangeRed
            End If

        Catch ex As Exception
            txtPwdNew.BackColor = Color.OrangeRed
            Call clsErrHandler.DisplayError(ex)
        Finally
            ' Finally also runs after each Exit Sub above, so the connection is closed on every
            ' early return.
            objConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' A dummy?!? function is required to force generating of type library.
    ''' </summary>
    Public Sub COMDummy()
        MsgBox("Dummy")
    End Sub

End Class
