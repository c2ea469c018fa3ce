<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_load
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ReceiberSerialToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReceiberSerialToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReceiberIPToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReceiberGPRSToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReceiberGPRSToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ReceiberSerialToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(484, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ReceiberSerialToolStripMenuItem
        '
        Me.ReceiberSerialToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ReceiberSerialToolStripMenuItem1, Me.ReceiberIPToolStripMenuItem, Me.ToolStripMenuItem1, Me.ReceiberGPRSToolStripMenuItem, Me.ReceiberGPRSToolStripMenuItem1})
        Me.ReceiberSerialToolStripMenuItem.Name = "ReceiberSerialToolStripMenuItem"
        Me.ReceiberSerialToolStripMenuItem.Size = New System.Drawing.Size(64, 20)
        Me.ReceiberSerialToolStripMenuItem.Text = "Receptor"
        '
        'ReceiberSerialToolStripMenuItem1
        '
        Me.ReceiberSerialToolStripMenuItem1.Name = "ReceiberSerialToolStripMenuItem1"
        Me.ReceiberSerialToolStripMenuItem1.Size = New System.Drawing.Size(180, 22)
        Me.ReceiberSerialToolStripMenuItem1.Text = "Receptor Serial"
        '
        'ReceiberIPToolStripMenuItem
        '
        Me.ReceiberIPToolStripMenuItem.Name = "ReceiberIPToolStripMenuItem"
        Me.ReceiberIPToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ReceiberIPToolStripMenuItem.Text = "Receptor IP 1"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(180, 22)
        Me.ToolStripMenuItem1.Text = "Receptor IP 2"
        '
        'ReceiberGPRSToolStripMenuItem
        '
        Me.ReceiberGPRSToolStripMenuItem.Name = "ReceiberGPRSToolStripMenuItem"
        Me.ReceiberGPRSToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ReceiberGPRSToolStripMenuItem.Text = "Receptor GPRS"
        '
        'ReceiberGPRSToolStripMenuItem1
        '
        Me.ReceiberGPRSToolStripMenuItem1.Name = "ReceiberGPRSToolStripMenuItem1"
        Me.ReceiberGPRSToolStripMenuItem1.Size = New System.Drawing.Size(180, 22)
        Me.ReceiberGPRSToolStripMenuItem1.Text = "Receptor Internet"
        '
        'frm_load
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 261)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frm_load"
        Me.Text = "Receptor Tellatra 2.0"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ReceiberSerialToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReceiberSerialToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReceiberIPToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReceiberGPRSToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReceiberGPRSToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
End Class
