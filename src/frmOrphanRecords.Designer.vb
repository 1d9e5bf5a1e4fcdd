<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOrphanRecords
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
        Me.components = New System.ComponentModel.Container()
        Me.dgvFKList = New System.Windows.Forms.DataGridView()
        Me.dgvOrphanRec = New System.Windows.Forms.DataGridView()
        Me.Menue_dgvOrphanRec = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SetValue = New System.Windows.Forms.ToolStripMenuItem()
        Me.Delete = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnSetValue = New System.Windows.Forms.Button()
        Me.btnShowRefTable = New System.Windows.Forms.Button()
        Me.lblRecCountShow = New System.Windows.Forms.Label()
        Me.btnListOrphanFKValuesDistinct = New System.Windows.Forms.Button()
        Me.btnEnableFK = New System.Windows.Forms.Button()
        CType(Me.dgvFKList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvOrphanRec, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Menue_dgvOrphanRec.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvFKList
        '
        Me.dgvFKList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.dgvFKList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvFKList.Location = New System.Drawing.Point(14, 105)
        Me.dgvFKList.Name = "dgvFKList"
        Me.dgvFKList.Size = New System.Drawing.Size(542, 645)
        Me.dgvFKList.TabIndex = 0
        '
        'dgvOrphanRec
        '
        Me.dgvOrphanRec.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgvOrphanRec.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvOrphanRec.ContextMenuStrip = Me.Menue_dgvOrphanRec
        Me.dgvOrphanRec.Location = New System.Drawing.Point(562, 105)
        Me.dgvOrphanRec.Name = "dgvOrphanRec"
        Me.dgvOrphanRec.Size = New System.Drawing.Size(820, 645)
        Me.dgvOrphanRec.TabIndex = 1
        '
        'Menue_dgvOrphanRec
        '
        Me.Menue_dgvOrphanRec.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SetValue, Me.Delete})
        Me.Menue_dgvOrphanRec.Name = "Menue_dgvOrphanRec"
        Me.Menue_dgvOrphanRec.Size = New System.Drawing.Size(216, 48)
        '
        'SetValue
        '
        Me.SetValue.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SetValue.Name = "SetValue"
        Me.SetValue.Size = New System.Drawing.Size(215, 22)
        Me.SetValue.Text = "Wert setzen..."
        '
        'Delete
        '
        Me.Delete.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Delete.Name = "Delete"
        Me.Delete.Size = New System.Drawing.Size(215, 22)
        Me.Delete.Text = "Datensatz(-sätze) löschen"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(181, 17)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Beziehungen / Foreign Keys:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(559, 19)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(142, 17)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Verwaiste Datensätze:"
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(562, 49)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(145, 50)
        Me.btnDelete.TabIndex = 4
        Me.btnDelete.Text = "Markierte Löschen"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnSetValue
        '
        Me.btnSetValue.Location = New System.Drawing.Point(713, 49)
        Me.btnSetValue.Name = "btnSetValue"
        Me.btnSetValue.Size = New System.Drawing.Size(145, 50)
        Me.btnSetValue.TabIndex = 5
        Me.btnSetValue.Text = "Wert setzen..."
        Me.btnSetValue.UseVisualStyleBackColor = True
        '
        'btnShowRefTable
        '
        Me.btnShowRefTable.Location = New System.Drawing.Point(166, 49)
        Me.btnShowRefTable.Name = "btnShowRefTable"
        Me.btnShowRefTable.Size = New System.Drawing.Size(145, 50)
        Me.btnShowRefTable.TabIndex = 6
        Me.btnShowRefTable.Text = "Master-Tabelle anzeigen"
        Me.btnShowRefTable.UseVisualStyleBackColor = True
        '
        'lblRecCountShow
        '
        Me.lblRecCountShow.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblRecCountShow.Location = New System.Drawing.Point(1296, 74)
        Me.lblRecCountShow.Name = "lblRecCountShow"
        Me.lblRecCountShow.Size = New System.Drawing.Size(86, 21)
        Me.lblRecCountShow.TabIndex = 7
        Me.lblRecCountShow.Text = "---"
        Me.lblRecCountShow.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnListOrphanFKValuesDistinct
        '
        Me.btnListOrphanFKValuesDistinct.Location = New System.Drawing.Point(864, 49)
        Me.btnListOrphanFKValuesDistinct.Name = "btnListOrphanFKValuesDistinct"
        Me.btnListOrphanFKValuesDistinct.Size = New System.Drawing.Size(145, 50)
        Me.btnListOrphanFKValuesDistinct.TabIndex = 8
        Me.btnListOrphanFKValuesDistinct.Text = "Ungültige Werte listen"
        Me.btnListOrphanFKValuesDistinct.UseVisualStyleBackColor = True
        '
        'btnEnableFK
        '
        Me.btnEnableFK.Location = New System.Drawing.Point(15, 49)
        Me.btnEnableFK.Name = "btnEnableFK"
        Me.btnEnableFK.Size = New System.Drawing.Size(145, 50)
        Me.btnEnableFK.TabIndex = 9
        Me.btnEnableFK.Text = "Foreign-Keys aktivieren"
        Me.btnEnableFK.UseVisualStyleBackColor = True
        '
        'frmOrphanRecords
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(1384, 752)
        Me.Controls.Add(Me.btnEnableFK)
        Me.Controls.Add(Me.btnListOrphanFKValuesDistinct)
        Me.Controls.Add(Me.lblRecCountShow)
        Me.Controls.Add(Me.btnShowRefTable)
        Me.Controls.Add(Me.btnSetValue)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.dgvOrphanRec)
        Me.Controls.Add(Me.dgvFKList)
        Me.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.Navy
        Me.Name = "frmOrphanRecords"
        Me.Text = "Verwaiste Datensätze"
        CType(Me.dgvFKList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvOrphanRec, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Menue_dgvOrphanRec.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents dgvFKList As DataGridView
    Friend WithEvents dgvOrphanRec As DataGridView
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Menue_dgvOrphanRec As ContextMenuStrip
    Friend WithEvents SetValue As ToolStripMenuItem
    Friend WithEvents Delete As ToolStripMenuItem
    Friend WithEvents btnDelete As Button
    Friend WithEvents btnSetValue As Button
    Friend WithEvents btnShowRefTable As Button
    Friend WithEvents lblRecCountShow As Label
    Friend WithEvents btnListOrphanFKValuesDistinct As Button
    Friend WithEvents btnEnableFK As Button
End Class
