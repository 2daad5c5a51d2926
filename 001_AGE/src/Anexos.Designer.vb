<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Anexos
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.lbForm = New System.Windows.Forms.Label()
        Me.ChaveSerie = New System.Windows.Forms.Label()
        Me.ChaveNr = New System.Windows.Forms.Label()
        Me.dgAnexos = New System.Windows.Forms.DataGridView()
        Me.btAnexar = New System.Windows.Forms.Button()
        Me.btAbrir = New System.Windows.Forms.Button()
        Me.btExcluir = New System.Windows.Forms.Button()
        CType(Me.dgAnexos, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lbCaption
        '
        Me.lbCaption.Font = New System.Drawing.Font("Arial", 12.0!)
        Me.lbCaption.Location = New System.Drawing.Point(8, 8)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(480, 24)
        Me.lbCaption.Text = "Anexos"
        '
        'lbForm: Text = the owner form's name, Tag = the request XML the owner extends.
        '
        Me.lbForm.Name = "Form"
        Me.lbForm.Tag = "<Anexos />"
        Me.lbForm.Visible = False
        Me.ChaveSerie.Name = "ChaveSerie"
        Me.ChaveSerie.Visible = False
        Me.ChaveNr.Name = "ChaveNr"
        Me.ChaveNr.Visible = False
        '
        'dgAnexos
        '
        Me.dgAnexos.AllowUserToAddRows = False
        Me.dgAnexos.AllowUserToDeleteRows = False
        Me.dgAnexos.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgAnexos.Location = New System.Drawing.Point(8, 40)
        Me.dgAnexos.MultiSelect = False
        Me.dgAnexos.Name = "dgAnexos"
        Me.dgAnexos.ReadOnly = True
        Me.dgAnexos.RowHeadersVisible = False
        Me.dgAnexos.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgAnexos.Size = New System.Drawing.Size(480, 220)
        Me.dgAnexos.TabIndex = 0
        '
        'btAnexar, btAbrir, btExcluir
        '
        Me.btAnexar.Location = New System.Drawing.Point(248, 268)
        Me.btAnexar.Name = "btAnexar"
        Me.btAnexar.Size = New System.Drawing.Size(76, 26)
        Me.btAnexar.TabIndex = 1
        Me.btAnexar.Text = "Anexar"
        Me.btAbrir.Location = New System.Drawing.Point(330, 268)
        Me.btAbrir.Name = "btAbrir"
        Me.btAbrir.Size = New System.Drawing.Size(76, 26)
        Me.btAbrir.TabIndex = 2
        Me.btAbrir.Text = "Abrir"
        Me.btExcluir.Location = New System.Drawing.Point(412, 268)
        Me.btExcluir.Name = "btExcluir"
        Me.btExcluir.Size = New System.Drawing.Size(76, 26)
        Me.btExcluir.TabIndex = 3
        Me.btExcluir.Text = "Excluir"
        '
        'Anexos
        '
        Me.ClientSize = New System.Drawing.Size(496, 302)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lbCaption, Me.lbForm, Me.ChaveSerie, Me.ChaveNr, Me.dgAnexos, Me.btAnexar, Me.btAbrir, Me.btExcluir})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Anexos"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Anexos"
        CType(Me.dgAnexos, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lbCaption As Label
    Friend WithEvents lbForm As Label
    Friend WithEvents ChaveSerie As Label
    Friend WithEvents ChaveNr As Label
    Friend WithEvents dgAnexos As DataGridView
    Friend WithEvents btAnexar As Button
    Friend WithEvents btAbrir As Button
    Friend WithEvents btExcluir As Button
End Class
