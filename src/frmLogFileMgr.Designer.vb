<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLogFileMgr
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
        Me.dgvLogFileInfo = New System.Windows.Forms.DataGridView()
        Me.btnBackupTransLog = New System.Windows.Forms.Button()
        Me.btnShowBackupHistory = New System.Windows.Forms.Button()
        Me.txtLogInfo = New System.Windows.Forms.TextBox()
        Me.lblHeadline = New System.Windows.Forms.Label()
        Me.btnOpenBackupDir = New System.Windows.Forms.Button()
        Me.btnMoreTools = New System.Windows.Forms.Button()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.lblStatementTimeout = New System.Windows.Forms.Label()
        Me.numStatementTimeout = New System.Windows.Forms.NumericUpDown()
        CType(Me.dgvLogFileInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numStatementTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvLogFileInfo
        '
        Me.dgvLogFileInfo.AllowUserToAddRows = False
        Me.dgvLogFileInfo.AllowUserToDeleteRows = False
        Me.dgvLogFileInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvLogFileInfo.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvLogFileInfo.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvLogFileInfo.Location = New System.Drawing.Point(14, 369)
        Me.dgvLogFileInfo.Margin = New System.Windows.Forms.Padding(4)
        Me.dgvLogFileInfo.Name = "dgvLogFileInfo"
        Me.dgvLogFileInfo.ReadOnly = True
        Me.dgvLogFileInfo.RowHeadersVisible = False
        Me.dgvLogFileInfo.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.dgvLogFileInfo.Size = New System.Drawing.Size(981, 53)
        Me.dgvLogFileInfo.TabIndex = 0
        '
        'btnBackupTransLog
        '
        Me.btnBackupTransLog.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btnBackupTransLog.Location = New System.Drawing.Point(14, 457)
        Me.btnBackupTransLog.Name = "btnBackupTransLog"
        Me.btnBackupTransLog.Size = New System.Drawing.Size(228, 64)
        Me.btnBackupTransLog.TabIndex = 1
        Me.btnBackupTransLog.Text = "Log-File abschneiden" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(ausleeren)"
        Me.btnBackupTransLog.UseVisualStyleBackColor = True
        '
        'btnShowBackupHistory
        '
        Me.btnShowBackupHistory.Location = New System.Drawing.Point(505, 457)
        Me.btnShowBackupHistory.Name = "btnShowBackupHistory"
        Me.btnShowBackupHistory.Size = New System.Drawing.Size(228, 64)
        Me.btnShowBackupHistory.TabIndex = 2
        Me.btnShowBackupHistory.Text = "Backup-Historie" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "anzeigen"
        Me.btnShowBackupHistory.UseVisualStyleBackColor = True
        '
        'txtLogInfo
        '
        Me.txtLogInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLogInfo.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLogInfo.ForeColor = System.Drawing.Color.Navy
        Me.txtLogInfo.Location = New System.Drawing.Point(14, 54)
        Me.txtLogInfo.Multiline = True
        Me.txtLogInfo.Name = "txtLogInfo"
        Me.txtLogInfo.ReadOnly = True
        Me.txtLogInfo.Size = New System.Drawing.Size(981, 308)
        Me.txtLogInfo.TabIndex = 3
        Me.txtLogInfo.Text = "Log-Info:"
        '
        'lblHeadline
        '
        Me.lblHeadline.AutoSize = True
        Me.lblHeadline.Location = New System.Drawing.Point(10, 19)
        Me.lblHeadline.Name = "lblHeadline"
        Me.lblHeadline.Size = New System.Drawing.Size(27, 19)
        Me.lblHeadline.TabIndex = 4
        Me.lblHeadline.Text = "---"
        '
        'btnOpenBackupDir
        '
        Me.btnOpenBackupDir.Location = New System.Drawing.Point(258, 457)
        Me.btnOpenBackupDir.Name = "btnOpenBackupDir"
        Me.btnOpenBackupDir.Size = New System.Drawing.Size(228, 64)
        Me.btnOpenBackupDir.TabIndex = 5
        Me.btnOpenBackupDir.Text = "Backup-Verzeichnis" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "öffnen"
        Me.btnOpenBackupDir.UseVisualStyleBackColor = True
        '
        'btnMoreTools
        '
        Me.btnMoreTools.BackColor = System.Drawing.Color.PaleGreen
        Me.btnMoreTools.Location = New System.Drawing.Point(767, 457)
        Me.btnMoreTools.Name = "btnMoreTools"
        Me.btnMoreTools.Size = New System.Drawing.Size(228, 64)
        Me.btnMoreTools.TabIndex = 6
        Me.btnMoreTools.Text = "Weitere Tools..."
        Me.btnMoreTools.UseVisualStyleBackColor = False
        Me.btnMoreTools.Visible = False
        '
        'Label16
        '
        Me.Label16.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.Label16.ForeColor = System.Drawing.Color.SlateGray
        Me.Label16.Location = New System.Drawing.Point(257, 531)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(58, 20)
        Me.Label16.TabIndex = 52
        Me.Label16.Text = "(min.)"
        '
        'lblStatementTimeout
        '
        Me.lblStatementTimeout.AutoSize = True
        Me.lblStatementTimeout.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.lblStatementTimeout.Location = New System.Drawing.Point(16, 529)
        Me.lblStatementTimeout.Name = "lblStatementTimeout"
        Me.lblStatementTimeout.Size = New System.Drawing.Size(181, 17)
        Me.lblStatementTimeout.TabIndex = 51
        Me.lblStatementTimeout.Text = "Timeout (0 = kein Timeout):"
        '
        'numStatementTimeout
        '
        Me.numStatementTimeout.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.numStatementTimeout.Location = New System.Drawing.Point(197, 527)
        Me.numStatementTimeout.Maximum = New Decimal(New Integer() {2147483647, 0, 0, 196608})
        Me.numStatementTimeout.Name = "numStatementTimeout"
        Me.numStatementTimeout.Size = New System.Drawing.Size(54, 24)
        Me.numStatementTimeout.TabIndex = 50
        '
        'frmLogFileMgr
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 19.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1017, 555)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.lblStatementTimeout)
        Me.Controls.Add(Me.numStatementTimeout)
        Me.Controls.Add(Me.btnMoreTools)
        Me.Controls.Add(Me.btnOpenBackupDir)
        Me.Controls.Add(Me.lblHeadline)
        Me.Controls.Add(Me.txtLogInfo)
        Me.Controls.Add(Me.btnShowBackupHistory)
        Me.Controls.Add(Me.btnBackupTransLog)
        Me.Controls.Add(Me.dgvLogFileInfo)
        Me.Font = New System.Drawing.Font("Tahoma", 12.0!)
        Me.ForeColor = System.Drawing.Color.Navy
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "frmLogFileMgr"
        Me.Text = "SQL-Server Datenbank / Log-File-Manager"
        CType(Me.dgvLogFileInfo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numStatementTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents dgvLogFileInfo As DataGridView
    Friend WithEvents btnBackupTransLog As Button
    Friend WithEvents btnShowBackupHistory As Button
    Friend WithEvents txtLogInfo As TextBox
    Friend WithEvents lblHeadline As Label
    Friend WithEvents btnOpenBackupDir As Button
    Friend WithEvents btnMoreTools As Button
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents lblStatementTimeout As System.Windows.Forms.Label
    Friend WithEvents numStatementTimeout As System.Windows.Forms.NumericUpDown
End Class
