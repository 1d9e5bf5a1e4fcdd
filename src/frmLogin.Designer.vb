<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLogin
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLogin))
        Me.btnShowPwdClear = New System.Windows.Forms.Button
        Me.btnCreateLoginForSqlSrvAuth = New System.Windows.Forms.Button
        Me.Label10 = New System.Windows.Forms.Label
        Me.txtSqlSrvLoginPwd = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.btnCreateLoginForWindowsAuth = New System.Windows.Forms.Button
        Me.txtCurWinUser = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtWinAuthUserName = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.btnShowSqlSrvLogins = New System.Windows.Forms.Button
        Me.txtSqlSrvLoginName = New System.Windows.Forms.TextBox
        Me.btnSrvCnn = New System.Windows.Forms.Button
        Me.lblAdminLoginInfo = New System.Windows.Forms.Label
        Me.btnCreateLoginsFromListForSqlSrvAuth = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnOpen_Compmgmt = New System.Windows.Forms.Button
        Me.btnOpenADMgmt = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.cbxPwdCheckPolicy = New System.Windows.Forms.CheckBox
        Me.cbxPwdCheckExpiration = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'btnShowPwdClear
        '
        Me.btnShowPwdClear.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.btnShowPwdClear.Location = New System.Drawing.Point(549, 113)
        Me.btnShowPwdClear.Name = "btnShowPwdClear"
        Me.btnShowPwdClear.Size = New System.Drawing.Size(145, 29)
        Me.btnShowPwdClear.TabIndex = 69
        Me.btnShowPwdClear.Text = "anzeigen / *****"
        Me.btnShowPwdClear.UseVisualStyleBackColor = True
        '
        'btnCreateLoginForSqlSrvAuth
        '
        Me.btnCreateLoginForSqlSrvAuth.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnCreateLoginForSqlSrvAuth.Location = New System.Drawing.Point(736, 113)
        Me.btnCreateLoginForSqlSrvAuth.Name = "btnCreateLoginForSqlSrvAuth"
        Me.btnCreateLoginForSqlSrvAuth.Size = New System.Drawing.Size(185, 60)
        Me.btnCreateLoginForSqlSrvAuth.TabIndex = 3
        Me.btnCreateLoginForSqlSrvAuth.Text = "SQL-Server-Login anlegen"
        Me.btnCreateLoginForSqlSrvAuth.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(408, 123)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(107, 24)
        Me.Label10.TabIndex = 67
        Me.Label10.Text = "Kennwort:"
        '
        'txtSqlSrvLoginPwd
        '
        Me.txtSqlSrvLoginPwd.Location = New System.Drawing.Point(411, 149)
        Me.txtSqlSrvLoginPwd.Name = "txtSqlSrvLoginPwd"
        Me.txtSqlSrvLoginPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtSqlSrvLoginPwd.Size = New System.Drawing.Size(283, 24)
        Me.txtSqlSrvLoginPwd.TabIndex = 2
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(23, 123)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(286, 24)
        Me.Label9.TabIndex = 65
        Me.Label9.Text = "Login-Name:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Maroon
        Me.Label8.Location = New System.Drawing.Point(22, 88)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(452, 23)
        Me.Label8.TabIndex = 64
        Me.Label8.Text = "(A) SQL-Server Login anlegen (SQL-Server-Authent.)"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(23, 363)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(231, 17)
        Me.Label7.TabIndex = 63
        Me.Label7.Text = "Format:  Domäne\Benutzer(Gruppe)"
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 9.0!)
        Me.Label6.Location = New System.Drawing.Point(23, 405)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(671, 52)
        Me.Label6.TabIndex = 62
        Me.Label6.Text = resources.GetString("Label6.Text")
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 9.0!)
        Me.Label5.Location = New System.Drawing.Point(23, 463)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(719, 85)
        Me.Label5.TabIndex = 61
        Me.Label5.Text = resources.GetString("Label5.Text")
        '
        'btnCreateLoginForWindowsAuth
        '
        Me.btnCreateLoginForWindowsAuth.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnCreateLoginForWindowsAuth.Location = New System.Drawing.Point(736, 301)
        Me.btnCreateLoginForWindowsAuth.Name = "btnCreateLoginForWindowsAuth"
        Me.btnCreateLoginForWindowsAuth.Size = New System.Drawing.Size(185, 60)
        Me.btnCreateLoginForWindowsAuth.TabIndex = 6
        Me.btnCreateLoginForWindowsAuth.Text = "Windows-Login anlegen"
        Me.btnCreateLoginForWindowsAuth.UseVisualStyleBackColor = True
        '
        'txtCurWinUser
        '
        Me.txtCurWinUser.BackColor = System.Drawing.Color.Gray
        Me.txtCurWinUser.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtCurWinUser.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.txtCurWinUser.Location = New System.Drawing.Point(411, 337)
        Me.txtCurWinUser.Name = "txtCurWinUser"
        Me.txtCurWinUser.ReadOnly = True
        Me.txtCurWinUser.Size = New System.Drawing.Size(283, 17)
        Me.txtCurWinUser.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(408, 310)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(175, 24)
        Me.Label4.TabIndex = 58
        Me.Label4.Text = "Aktueller Benutzer (Info):"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(23, 310)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(286, 24)
        Me.Label3.TabIndex = 57
        Me.Label3.Text = "Win-Benutzer oder -Gruppe:"
        '
        'txtWinAuthUserName
        '
        Me.txtWinAuthUserName.Location = New System.Drawing.Point(26, 336)
        Me.txtWinAuthUserName.Name = "txtWinAuthUserName"
        Me.txtWinAuthUserName.Size = New System.Drawing.Size(283, 24)
        Me.txtWinAuthUserName.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Maroon
        Me.Label2.Location = New System.Drawing.Point(22, 276)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(899, 23)
        Me.Label2.TabIndex = 55
        Me.Label2.Text = "(B) Login für Windows-Benutzer oder -Benutzergruppe anlegen (Windows-Authent. / T" & _
            "rusted Connection)"
        '
        'btnShowSqlSrvLogins
        '
        Me.btnShowSqlSrvLogins.Font = New System.Drawing.Font("Tahoma", 9.0!)
        Me.btnShowSqlSrvLogins.Location = New System.Drawing.Point(736, 12)
        Me.btnShowSqlSrvLogins.Name = "btnShowSqlSrvLogins"
        Me.btnShowSqlSrvLogins.Size = New System.Drawing.Size(185, 60)
        Me.btnShowSqlSrvLogins.TabIndex = 7
        Me.btnShowSqlSrvLogins.Text = "vorhandene" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "SQL-Server-Logins anzeigen"
        Me.btnShowSqlSrvLogins.UseVisualStyleBackColor = True
        '
        'txtSqlSrvLoginName
        '
        Me.txtSqlSrvLoginName.Location = New System.Drawing.Point(26, 149)
        Me.txtSqlSrvLoginName.Name = "txtSqlSrvLoginName"
        Me.txtSqlSrvLoginName.Size = New System.Drawing.Size(283, 24)
        Me.txtSqlSrvLoginName.TabIndex = 1
        '
        'btnSrvCnn
        '
        Me.btnSrvCnn.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnSrvCnn.Location = New System.Drawing.Point(26, 12)
        Me.btnSrvCnn.Name = "btnSrvCnn"
        Me.btnSrvCnn.Size = New System.Drawing.Size(289, 51)
        Me.btnSrvCnn.TabIndex = 0
        Me.btnSrvCnn.Text = "SQL-Server Login" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(SysAdmin-Anmeldung)"
        Me.btnSrvCnn.UseVisualStyleBackColor = True
        '
        'lblAdminLoginInfo
        '
        Me.lblAdminLoginInfo.AutoSize = True
        Me.lblAdminLoginInfo.Location = New System.Drawing.Point(321, 46)
        Me.lblAdminLoginInfo.Name = "lblAdminLoginInfo"
        Me.lblAdminLoginInfo.Size = New System.Drawing.Size(23, 17)
        Me.lblAdminLoginInfo.TabIndex = 74
        Me.lblAdminLoginInfo.Text = "---"
        '
        'btnCreateLoginsFromListForSqlSrvAuth
        '
        Me.btnCreateLoginsFromListForSqlSrvAuth.Font = New System.Drawing.Font("Tahoma", 9.0!)
        Me.btnCreateLoginsFromListForSqlSrvAuth.Location = New System.Drawing.Point(26, 179)
        Me.btnCreateLoginsFromListForSqlSrvAuth.Name = "btnCreateLoginsFromListForSqlSrvAuth"
        Me.btnCreateLoginsFromListForSqlSrvAuth.Size = New System.Drawing.Size(162, 60)
        Me.btnCreateLoginsFromListForSqlSrvAuth.TabIndex = 75
        Me.btnCreateLoginsFromListForSqlSrvAuth.Text = "Mehrere LogIns über Liste anlegen (CSV-Datei)"
        Me.btnCreateLoginsFromListForSqlSrvAuth.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        '
        'btnOpen_Compmgmt
        '
        Me.btnOpen_Compmgmt.Font = New System.Drawing.Font("Tahoma", 9.0!)
        Me.btnOpen_Compmgmt.Location = New System.Drawing.Point(736, 454)
        Me.btnOpen_Compmgmt.Name = "btnOpen_Compmgmt"
        Me.btnOpen_Compmgmt.Size = New System.Drawing.Size(185, 33)
        Me.btnOpen_Compmgmt.TabIndex = 76
        Me.btnOpen_Compmgmt.Text = "Computer-Verwaltung"
        Me.btnOpen_Compmgmt.UseVisualStyleBackColor = True
        '
        'btnOpenADMgmt
        '
        Me.btnOpenADMgmt.Font = New System.Drawing.Font("Tahoma", 9.0!)
        Me.btnOpenADMgmt.Location = New System.Drawing.Point(736, 493)
        Me.btnOpenADMgmt.Name = "btnOpenADMgmt"
        Me.btnOpenADMgmt.Size = New System.Drawing.Size(185, 33)
        Me.btnOpenADMgmt.TabIndex = 77
        Me.btnOpenADMgmt.Text = "AD-Benutzer u. Computer"
        Me.btnOpenADMgmt.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.0!)
        Me.Label1.Location = New System.Drawing.Point(321, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(369, 14)
        Me.Label1.TabIndex = 78
        Me.Label1.Text = "(SysAdmin-LogIn mit der Berechtigung weitere LogIns anzulegen)"
        '
        'cbxPwdCheckPolicy
        '
        Me.cbxPwdCheckPolicy.AutoSize = True
        Me.cbxPwdCheckPolicy.Checked = True
        Me.cbxPwdCheckPolicy.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxPwdCheckPolicy.Location = New System.Drawing.Point(411, 179)
        Me.cbxPwdCheckPolicy.Name = "cbxPwdCheckPolicy"
        Me.cbxPwdCheckPolicy.Size = New System.Drawing.Size(199, 21)
        Me.cbxPwdCheckPolicy.TabIndex = 79
        Me.cbxPwdCheckPolicy.Text = "Kennwortrichtlinie erzwingen"
        Me.cbxPwdCheckPolicy.UseVisualStyleBackColor = True
        '
        'cbxPwdCheckExpiration
        '
        Me.cbxPwdCheckExpiration.AutoSize = True
        Me.cbxPwdCheckExpiration.Location = New System.Drawing.Point(411, 206)
        Me.cbxPwdCheckExpiration.Name = "cbxPwdCheckExpiration"
        Me.cbxPwdCheckExpiration.Size = New System.Drawing.Size(187, 21)
        Me.cbxPwdCheckExpiration.TabIndex = 80
        Me.cbxPwdCheckExpiration.Text = "Kennwortablauf erzwingen"
        Me.cbxPwdCheckExpiration.UseVisualStyleBackColor = True
        '
        'frmLogin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(933, 554)
        Me.Controls.Add(Me.cbxPwdCheckExpiration)
        Me.Controls.Add(Me.cbxPwdCheckPolicy)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnOpenADMgmt)
        Me.Controls.Add(Me.btnOpen_Compmgmt)
        Me.Controls.Add(Me.btnCreateLoginsFromListForSqlSrvAuth)
        Me.Controls.Add(Me.lblAdminLoginInfo)
        Me.Controls.Add(Me.btnSrvCnn)
        Me.Controls.Add(Me.txtSqlSrvLoginName)
        Me.Controls.Add(Me.btnShowSqlSrvLogins)
        Me.Controls.Add(Me.btnShowPwdClear)
        Me.Controls.Add(Me.btnCreateLoginForSqlSrvAuth)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.txtSqlSrvLoginPwd)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btnCreateLoginForWindowsAuth)
        Me.Controls.Add(Me.txtCurWinUser)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtWinAuthUserName)
        Me.Controls.Add(Me.Label2)
        Me.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.ForeColor = System.Drawing.Color.Navy
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "frmLogin"
        Me.Text = "SQL-Server-Logins anlegen"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnShowPwdClear As System.Windows.Forms.Button
    Friend WithEvents btnCreateLoginForSqlSrvAuth As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtSqlSrvLoginPwd As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnCreateLoginForWindowsAuth As System.Windows.Forms.Button
    Friend WithEvents txtCurWinUser As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtWinAuthUserName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnShowSqlSrvLogins As System.Windows.Forms.Button
    Friend WithEvents txtSqlSrvLoginName As System.Windows.Forms.TextBox
    Friend WithEvents btnSrvCnn As System.Windows.Forms.Button
    Friend WithEvents lblAdminLoginInfo As System.Windows.Forms.Label
    Friend WithEvents btnCreateLoginsFromListForSqlSrvAuth As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents btnOpen_Compmgmt As System.Windows.Forms.Button
    Friend WithEvents btnOpenADMgmt As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbxPwdCheckPolicy As System.Windows.Forms.CheckBox
    Friend WithEvents cbxPwdCheckExpiration As System.Windows.Forms.CheckBox
End Class
