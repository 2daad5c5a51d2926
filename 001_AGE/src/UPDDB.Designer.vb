<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UPDDB
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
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

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UPDDB))
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.cmdAtualizar = New AGE.AGEForms.AGEButton()
        Me.pbUpdate = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(124, 94)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(126, 1)
        Me.LineFocus.TabIndex = 0
        Me.LineFocus.Visible = False
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(486, -1)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(26, 30)
        Me.lbClose.TabIndex = 0
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbCaption.ForeColor = System.Drawing.Color.White
        Me.lbCaption.Location = New System.Drawing.Point(1, -1)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(335, 30)
        Me.lbCaption.TabIndex = 0
        '
        'cmdAtualizar
        '
        Me.cmdAtualizar.BackColor = System.Drawing.Color.Transparent
        Me.cmdAtualizar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAtualizar.Enabled = False
        Me.cmdAtualizar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAtualizar.FlatAppearance.BorderSize = 0
        Me.cmdAtualizar.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAtualizar.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdAtualizar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAtualizar.Image = CType(resources.GetObject("cmdAtualizar.Image"), System.Drawing.Image)
        Me.cmdAtualizar.Location = New System.Drawing.Point(400, 48)
        Me.cmdAtualizar.Name = "cmdAtualizar"
        Me.cmdAtualizar.Size = New System.Drawing.Size(103, 47)
        Me.cmdAtualizar.TabIndex = 0
        Me.cmdAtualizar.UseVisualStyleBackColor = False
        '
        'pbUpdate
        '
        Me.pbUpdate.Location = New System.Drawing.Point(3, 118)
        Me.pbUpdate.Name = "pbUpdate"
        Me.pbUpdate.Size = New System.Drawing.Size(509, 24)
        Me.pbUpdate.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbUpdate.TabIndex = 0
        Me.pbUpdate.Visible = False
        '
        'UPDDB
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(523, 157)
        Me.ControlBox = False
        Me.Controls.Add(Me.pbUpdate)
        Me.Controls.Add(Me.cmdAtualizar)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "UPDDB"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Atualizar Banco de Dados"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LineFocus As Label
    Friend WithEvents lbClose As Label
    Friend WithEvents lbCaption As Label
    Friend WithEvents cmdAtualizar As AGEForms.AGEButton
    Friend WithEvents pbUpdate As ProgressBar
End Class
