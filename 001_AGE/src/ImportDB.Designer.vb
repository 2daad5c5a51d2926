<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImportDB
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
        Me.Importar = New System.Windows.Forms.Button()
        Me.Server = New System.Windows.Forms.TextBox()
        Me.DB = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'Importar
        '
        Me.Importar.Location = New System.Drawing.Point(64, 118)
        Me.Importar.Name = "Importar"
        Me.Importar.Size = New System.Drawing.Size(347, 66)
        Me.Importar.TabIndex = 0
        Me.Importar.Text = "Importar"
        Me.Importar.UseVisualStyleBackColor = True
        '
        'Server
        '
        Me.Server.Location = New System.Drawing.Point(64, 38)
        Me.Server.Name = "Server"
        Me.Server.Size = New System.Drawing.Size(347, 20)
        Me.Server.TabIndex = 1
        '
        'DB
        '
        Me.DB.Location = New System.Drawing.Point(64, 64)
        Me.DB.Name = "DB"
        Me.DB.Size = New System.Drawing.Size(347, 20)
        Me.DB.TabIndex = 2
        '
        'ImportDB
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(434, 220)
        Me.Controls.Add(Me.DB)
        Me.Controls.Add(Me.Server)
        Me.Controls.Add(Me.Importar)
        Me.Name = "ImportDB"
        Me.Text = "ImportDB"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Importar As Button
    Friend WithEvents Server As TextBox
    Friend WithEvents DB As TextBox
End Class
