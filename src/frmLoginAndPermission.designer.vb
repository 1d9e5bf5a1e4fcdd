<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLoginAndPermission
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
        Me.btnSrvCnn = New System.Windows.Forms.Button()
        Me.lblSQLSrvLoginInfo = New System.Windows.Forms.Label()
        Me.clbDatabaseList = New System.Windows.Forms.CheckedListBox()
        Me.btnSetPermission = New System.Windows.Forms.Button()
        Me.lblUsrList = New System.Windows.Forms.Label()
        Me.gbxPermission = New System.Windows.Forms.GroupBox()
        Me.cbxPermViewDefinition = New System.Windows.Forms.CheckBox()
        Me.cbxPermExecute = New System.Windows.Forms.CheckBox()
        Me.cbxPermDelete = New System.Windows.Forms.CheckBox()
        Me.cbxPermUpdate = New System.Windows.Forms.CheckBox()
        Me.cbxPermInsert = New System.Windows.Forms.CheckBox()
        Me.cbxPermSelect = New System.Windows.Forms.CheckBox()
        Me.lblDBList = New System.Windows.Forms.Label()
        Me.txtLogInfo = New System.Windows.Forms.TextBox()
        Me.cbxListSystemDBs = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.dgvLoginList = New System.Windows.Forms.DataGridView()
        Me.cbxServerRoleDBCreator = New System.Windows.Forms.CheckBox()
        Me.btnCreateNewSqlSrvLogin = New System.Windows.Forms.Button()
        Me.btnRefreshLoginList = New System.Windows.Forms.Button()
        Me.cbxServerRoleBackupOperator = New System.Windows.Forms.CheckBox()
        Me.txtSchemaName = New System.Windows.Forms.TextBox()
        Me.gbxPermission.SuspendLayout()
        CType(Me.dgvLoginList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnSrvCnn
        '
        Me.btnSrvCnn.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnSrvCnn.Location = New System.Drawing.Point(30, 61)
        Me.btnSrvCnn.Name = "btnSrvCnn"
        Me.btnSrvCnn.Size = New System.Drawing.Size(289, 51)
        Me.btnSrvCnn.TabIndex = 0
        Me.btnSrvCnn.Text = "SQL-Server Login" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(Admin-Anmeldung)"
        Me.btnSrvCnn.UseVisualStyleBackColor = True
        '
        'lblSQLSrvLoginInfo
        '
        Me.lblSQLSrvLoginInfo.Location = New System.Drawing.Point(27, 115)
        Me.lblSQLSrvLoginInfo.Name = "lblSQLSrvLoginInfo"
        Me.lblSQLSrvLoginInfo.Size = New System.Drawing.Size(292, 48)
        Me.lblSQLSrvLoginInfo.TabIndex = 1
        Me.lblSQLSrvLoginInfo.Text = "-"
        '
        'clbDatabaseList
        '
        Me.clbDatabaseList.CheckOnClick = True
        Me.clbDatabaseList.FormattingEnabled = True
        Me.clbDatabaseList.Location = New System.Drawing.Point(30, 211)
        Me.clbDatabaseList.Name = "clbDatabaseList"
        Me.clbDatabaseList.Size = New System.Drawing.Size(289, 213)
        Me.clbDatabaseList.TabIndex = 2
        '
        'btnSetPermission
        '
        Me.btnSetPermission.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSetPermission.Enabled = False
        Me.btnSetPermission.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnSetPermission.Location = New System.Drawing.Point(809, 716)
        Me.btnSetPermission.Name = "btnSetPermission"
        Me.btnSetPermission.Size = New System.Drawing.Size(289, 69)
        Me.btnSetPermission.TabIndex = 4
        Me.btnSetPermission.Text = "Berechtigung setzen"
        Me.btnSetPermission.UseVisualStyleBackColor = True
        '
        'lblUsrList
        '
        Me.lblUsrList.AutoSize = True
        Me.lblUsrList.Location = New System.Drawing.Point(344, 41)
        Me.lblUsrList.Name = "lblUsrList"
        Me.lblUsrList.Size = New System.Drawing.Size(52, 17)
        Me.lblUsrList.TabIndex = 5
        Me.lblUsrList.Text = "Logins:"
        '
        'gbxPermission
        '
        Me.gbxPermission.Controls.Add(Me.cbxPermViewDefinition)
        Me.gbxPermission.Controls.Add(Me.cbxPermExecute)
        Me.gbxPermission.Controls.Add(Me.cbxPermDelete)
        Me.gbxPermission.Controls.Add(Me.cbxPermUpdate)
        Me.gbxPermission.Controls.Add(Me.cbxPermInsert)
        Me.gbxPermission.Controls.Add(Me.cbxPermSelect)
        Me.gbxPermission.Location = New System.Drawing.Point(30, 455)
        Me.gbxPermission.Name = "gbxPermission"
        Me.gbxPermission.Size = New System.Drawing.Size(289, 190)
        Me.gbxPermission.TabIndex = 8
        Me.gbxPermission.TabStop = False
        Me.gbxPermission.Text = "Berechtigung:"
        '
        'cbxPermViewDefinition
        '
        Me.cbxPermViewDefinition.AutoSize = True
        Me.cbxPermViewDefinition.Checked = True
        Me.cbxPermViewDefinition.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxPermViewDefinition.Location = New System.Drawing.Point(6, 162)
        Me.cbxPermViewDefinition.Name = "cbxPermViewDefinition"
        Me.cbxPermViewDefinition.Size = New System.Drawing.Size(242, 21)
        Me.cbxPermViewDefinition.TabIndex = 5
        Me.cbxPermViewDefinition.Text = "VIEW Definition (Strukturinfo lesen)"
        Me.cbxPermViewDefinition.UseVisualStyleBackColor = True
        '
        'cbxPermExecute
        '
        Me.cbxPermExecute.AutoSize = True
        Me.cbxPermExecute.Checked = True
        Me.cbxPermExecute.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxPermExecute.Location = New System.Drawing.Point(6, 135)
        Me.cbxPermExecute.Name = "cbxPermExecute"
        Me.cbxPermExecute.Size = New System.Drawing.Size(263, 21)
        Me.cbxPermExecute.TabIndex = 4
        Me.cbxPermExecute.Text = "EXECUTE (Ausführen von Prozeduren)"
        Me.cbxPermExecute.UseVisualStyleBackColor = True
        '
        'cbxPermDelete
        '
        Me.cbxPermDelete.AutoSize = True
        Me.cbxPermDelete.Checked = True
        Me.cbxPermDelete.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxPermDelete.Location = New System.Drawing.Point(6, 108)
        Me.cbxPermDelete.Name = "cbxPermDelete"
        Me.cbxPermDelete.Size = New System.Drawing.Size(182, 21)
        Me.cbxPermDelete.TabIndex = 3
        Me.cbxPermDelete.Text = "DELETE (Daten Löschen)"
        Me.cbxPermDelete.UseVisualStyleBackColor = True
        '
        'cbxPermUpdate
        '
        Me.cbxPermUpdate.AutoSize = True
        Me.cbxPermUpdate.Checked = True
        Me.cbxPermUpdate.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxPermUpdate.Location = New System.Drawing.Point(6, 81)
        Me.cbxPermUpdate.Name = "cbxPermUpdate"
        Me.cbxPermUpdate.Size = New System.Drawing.Size(176, 21)
        Me.cbxPermUpdate.TabIndex = 2
        Me.cbxPermUpdate.Text = "UPDATE (Daten ändern)"
        Me.cbxPermUpdate.UseVisualStyleBackColor = True
        '
        'cbxPermInsert
        '
        Me.cbxPermInsert.AutoSize = True
        Me.cbxPermInsert.Checked = True
        Me.cbxPermInsert.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxPermInsert.Location = New System.Drawing.Point(6, 54)
        Me.cbxPermInsert.Name = "cbxPermInsert"
        Me.cbxPermInsert.Size = New System.Drawing.Size(216, 21)
        Me.cbxPermInsert.TabIndex = 1
        Me.cbxPermInsert.Text = "INSERT (Neue Daten Einfügen)"
        Me.cbxPermInsert.UseVisualStyleBackColor = True
        '
        'cbxPermSelect
        '
        Me.cbxPermSelect.AutoSize = True
        Me.cbxPermSelect.Checked = True
        Me.cbxPermSelect.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxPermSelect.Location = New System.Drawing.Point(6, 27)
        Me.cbxPermSelect.Name = "cbxPermSelect"
        Me.cbxPermSelect.Size = New System.Drawing.Size(165, 21)
        Me.cbxPermSelect.TabIndex = 0
        Me.cbxPermSelect.Text = "SELECT (Daten Lesen)"
        Me.cbxPermSelect.UseVisualStyleBackColor = True
        '
        'lblDBList
        '
        Me.lblDBList.AutoSize = True
        Me.lblDBList.Location = New System.Drawing.Point(27, 191)
        Me.lblDBList.Name = "lblDBList"
        Me.lblDBList.Size = New System.Drawing.Size(95, 17)
        Me.lblDBList.TabIndex = 10
        Me.lblDBList.Text = "Datenbanken:"
        '
        'txtLogInfo
        '
        Me.txtLogInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLogInfo.BackColor = System.Drawing.SystemColors.Control
        Me.txtLogInfo.Location = New System.Drawing.Point(30, 716)
        Me.txtLogInfo.Multiline = True
        Me.txtLogInfo.Name = "txtLogInfo"
        Me.txtLogInfo.Size = New System.Drawing.Size(773, 69)
        Me.txtLogInfo.TabIndex = 16
        '
        'cbxListSystemDBs
        '
        Me.cbxListSystemDBs.AutoSize = True
        Me.cbxListSystemDBs.Location = New System.Drawing.Point(149, 187)
        Me.cbxListSystemDBs.Name = "cbxListSystemDBs"
        Me.cbxListSystemDBs.Size = New System.Drawing.Size(170, 21)
        Me.cbxListSystemDBs.TabIndex = 18
        Me.cbxListSystemDBs.Text = "auch System-DBs listen"
        Me.cbxListSystemDBs.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(33, 427)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(208, 17)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "Auf Schema  (Standard = 'dbo'):"
        '
        'dgvLoginList
        '
        Me.dgvLoginList.AllowUserToAddRows = False
        Me.dgvLoginList.AllowUserToDeleteRows = False
        Me.dgvLoginList.AllowUserToOrderColumns = True
        Me.dgvLoginList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvLoginList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvLoginList.Location = New System.Drawing.Point(347, 62)
        Me.dgvLoginList.Name = "dgvLoginList"
        Me.dgvLoginList.Size = New System.Drawing.Size(751, 648)
        Me.dgvLoginList.TabIndex = 21
        '
        'cbxServerRoleDBCreator
        '
        Me.cbxServerRoleDBCreator.AutoSize = True
        Me.cbxServerRoleDBCreator.Checked = True
        Me.cbxServerRoleDBCreator.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxServerRoleDBCreator.Location = New System.Drawing.Point(36, 689)
        Me.cbxServerRoleDBCreator.Name = "cbxServerRoleDBCreator"
        Me.cbxServerRoleDBCreator.Size = New System.Drawing.Size(213, 21)
        Me.cbxServerRoleDBCreator.TabIndex = 22
        Me.cbxServerRoleDBCreator.Text = "Server-Rolle 'dbcreator' setzen"
        Me.cbxServerRoleDBCreator.ThreeState = True
        Me.cbxServerRoleDBCreator.UseVisualStyleBackColor = True
        '
        'btnCreateNewSqlSrvLogin
        '
        Me.btnCreateNewSqlSrvLogin.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnCreateNewSqlSrvLogin.Location = New System.Drawing.Point(402, 7)
        Me.btnCreateNewSqlSrvLogin.Name = "btnCreateNewSqlSrvLogin"
        Me.btnCreateNewSqlSrvLogin.Size = New System.Drawing.Size(289, 51)
        Me.btnCreateNewSqlSrvLogin.TabIndex = 23
        Me.btnCreateNewSqlSrvLogin.Text = "Neues Login..."
        Me.btnCreateNewSqlSrvLogin.UseVisualStyleBackColor = True
        '
        'btnRefreshLoginList
        '
        Me.btnRefreshLoginList.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRefreshLoginList.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.btnRefreshLoginList.Location = New System.Drawing.Point(956, 26)
        Me.btnRefreshLoginList.Name = "btnRefreshLoginList"
        Me.btnRefreshLoginList.Size = New System.Drawing.Size(142, 32)
        Me.btnRefreshLoginList.TabIndex = 24
        Me.btnRefreshLoginList.Text = "Refresh"
        Me.btnRefreshLoginList.UseVisualStyleBackColor = True
        '
        'cbxServerRoleBackupOperator
        '
        Me.cbxServerRoleBackupOperator.AutoSize = True
        Me.cbxServerRoleBackupOperator.Checked = True
        Me.cbxServerRoleBackupOperator.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxServerRoleBackupOperator.Location = New System.Drawing.Point(36, 651)
        Me.cbxServerRoleBackupOperator.Name = "cbxServerRoleBackupOperator"
        Me.cbxServerRoleBackupOperator.Size = New System.Drawing.Size(278, 21)
        Me.cbxServerRoleBackupOperator.TabIndex = 25
        Me.cbxServerRoleBackupOperator.Text = "Datenbank-Rolle 'backupoperator' setzen"
        Me.cbxServerRoleBackupOperator.UseVisualStyleBackColor = True
        '
        'txtSchemaName
        '
        Me.txtSchemaName.Location = New System.Drawing.Point(242, 427)
        Me.txtSchemaName.Name = "txtSchemaName"
        Me.txtSchemaName.Size = New System.Drawing.Size(77, 24)
        Me.txtSchemaName.TabIndex = 26
        Me.txtSchemaName.Text = "dbo"
        '
        'frmLoginAndPermission
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(1105, 804)
        Me.Controls.Add(Me.txtSchemaName)
        Me.Controls.Add(Me.cbxServerRoleBackupOperator)
        Me.Controls.Add(Me.btnRefreshLoginList)
        Me.Controls.Add(Me.btnCreateNewSqlSrvLogin)
        Me.Controls.Add(Me.cbxServerRoleDBCreator)
        Me.Controls.Add(Me.dgvLoginList)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cbxListSystemDBs)
        Me.Controls.Add(Me.txtLogInfo)
        Me.Controls.Add(Me.lblDBList)
        Me.Controls.Add(Me.gbxPermission)
        Me.Controls.Add(Me.lblUsrList)
        Me.Controls.Add(Me.btnSetPermission)
        Me.Controls.Add(Me.clbDatabaseList)
        Me.Controls.Add(Me.lblSQLSrvLoginInfo)
        Me.Controls.Add(Me.btnSrvCnn)
        Me.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.ForeColor = System.Drawing.Color.Navy
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "frmLoginAndPermission"
        Me.Text = "Logins und Berechtigungen"
        Me.gbxPermission.ResumeLayout(False)
        Me.gbxPermission.PerformLayout()
        CType(Me.dgvLoginList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnSrvCnn As Button
    Friend WithEvents lblSQLSrvLoginInfo As Label
    Friend WithEvents clbDatabaseList As CheckedListBox
    Friend WithEvents btnSetPermission As Button
    Friend WithEvents lblUsrList As Label
    Friend WithEvents gbxPermission As GroupBox
    Friend WithEvents lblDBList As Label
    Friend WithEvents txtLogInfo As TextBox
    Friend WithEvents cbxListSystemDBs As CheckBox
    Friend WithEvents cbxPermExecute As CheckBox
    Friend WithEvents cbxPermDelete As CheckBox
    Friend WithEvents cbxPermUpdate As CheckBox
    Friend WithEvents cbxPermInsert As CheckBox
    Friend WithEvents cbxPermSelect As CheckBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cbxPermViewDefinition As CheckBox
    Friend WithEvents dgvLoginList As DataGridView
    Friend WithEvents cbxServerRoleDBCreator As CheckBox
    Friend WithEvents btnCreateNewSqlSrvLogin As Button
    Friend WithEvents btnRefreshLoginList As Button
    Friend WithEvents cbxServerRoleBackupOperator As CheckBox
    Friend WithEvents txtSchemaName As TextBox
End Class
