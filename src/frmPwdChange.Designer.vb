<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPwdChange
    Inherits System.Windows.Forms.Form

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.txtUserID = New System.Windows.Forms.TextBox()
        Me.txtPwdExist = New System.Windows.Forms.TextBox()
        Me.txtPwdNew = New System.Windows.Forms.TextBox()
        Me.txtPwdNew2 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnChangePwd = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtUserID
        '
        Me.txtUserID.Location = New System.Drawing.Point(264, 89)
        Me.txtUserID.Name = "txtUserID"
        Me.txtUserID.Size = New System.Drawing.Size(281, 25)
        Me.txtUserID.TabIndex = 0
        '
        'txtPwdExist
        '
        Me.txtPwdExist.Location = New System.Drawing.Point(264, 139)
        Me.txtPwdExist.Name = "txtPwdExist"
        Me.txtPwdExist.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPwdExist.Size = New System.Drawing.Size(281, 25)
        Me.txtPwdExist.TabIndex = 1
        '
        'txtPwdNew
        '
        Me.txtPwdNew.Location = New System.Drawing.Point(264, 240)
        Me.txtPwdNew.Name = "txtPwdNew"
        Me.txtPwdNew.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPwdNew.Size = New System.Drawing.Size(281, 25)
        Me.txtPwdNew.TabIndex = 2
        '
        'txtPwdNew2
        '
        Me.txtPwdNew2.Location = New System.Drawing.Point(264, 287)
        Me.txtPwdNew2.Name = "txtPwdNew2"
        Me.txtPwdNew2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPwdNew2.Size = New System.Drawing.Size(281, 25)
        Me.txtPwdNew2.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(35, 92)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 18)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "LogIn-Name:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(35, 142)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(132, 18)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Aktuelles Passwort:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(35, 243)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(117, 18)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Neues Passwort:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(35, 290)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(197, 18)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Neues Passwort wiederholen:"
        '
        'btnChangePwd
        '
        Me.btnChangePwd.Location = New System.Drawing.Point(264, 352)
        Me.btnChangePwd.Name = "btnChangePwd"
        Me.btnChangePwd.Size = New System.Drawing.Size(281, 56)
        Me.btnChangePwd.TabIndex = 4
        Me.btnChangePwd.Text = "Passwort ändern"
        Me.btnChangePwd.UseVisualStyleBackColor = True
        '
        'frmPwdChange
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 18.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(606, 454)
        Me.Controls.Add(Me.btnChangePwd)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtPwdNew2)
        Me.Controls.Add(Me.txtPwdNew)
        Me.Controls.Add(Me.txtPwdExist)
        Me.Controls.Add(Me.txtUserID)
        Me.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.Navy
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "frmPwdChange"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SQL-Server-Login Passwort ändern"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtUserID As TextBox
    Friend WithEvents txtPwdExist As TextBox
    Friend WithEvents txtPwdNew As TextBox
    Friend WithEvents txtPwdNew2 As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents btnChangePwd As Button
End Class
