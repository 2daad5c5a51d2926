<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Sobre
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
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
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Me.lbClose = New System.Windows.Forms.Label()
    Me.lbCaption = New System.Windows.Forms.Label()
    Me.SuspendLayout()
    '
    'lbClose
    '
    Me.lbClose.BackColor = System.Drawing.Color.Transparent
    Me.lbClose.CausesValidation = False
    Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
    Me.lbClose.Location = New System.Drawing.Point(354, -1)
    Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.lbClose.Name = "lbClose"
    Me.lbClose.Size = New System.Drawing.Size(26, 24)
    Me.lbClose.TabIndex = 1
    '
    'lbCaption
    '
    Me.lbCaption.BackColor = System.Drawing.Color.Transparent
    Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
    Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.75!)
    Me.lbCaption.ForeColor = System.Drawing.Color.White
    Me.lbCaption.Location = New System.Drawing.Point(11, -1)
    Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.lbCaption.Name = "lbCaption"
    Me.lbCaption.Padding = New System.Windows.Forms.Padding(60, 0, 0, 0)
    Me.lbCaption.Size = New System.Drawing.Size(301, 24)
    Me.lbCaption.TabIndex = 2
    '
    'Sobre
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
    Me.ClientSize = New System.Drawing.Size(485, 190)
    Me.ControlBox = False
    Me.Controls.Add(Me.lbCaption)
    Me.Controls.Add(Me.lbClose)
    Me.DoubleBuffered = True
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
    Me.Name = "Sobre"
    Me.Text = "Licença e Atualização"
    Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lbClose As Label
  Friend WithEvents lbCaption As Label
End Class
