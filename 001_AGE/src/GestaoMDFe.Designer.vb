<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GestaoMDFe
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
        Me.SuspendLayout()
        '
        'GestaoMDFe
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(350, 281)
        Me.ControlBox = False
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "GestaoMDFe"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Gestão de MDF-e"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmdOrderUp As AGE.AGEForms.AGEButton
    Friend WithEvents cmdExportar As AGE.AGEForms.AGEButton
    Friend WithEvents cmdPrint As AGE.AGEForms.AGEButton
    Friend WithEvents cmdOperador As AGE.AGEForms.AGEButton
    Friend WithEvents cmdOrder As AGE.AGEForms.AGEButton
    Friend WithEvents cmdFiltro As AGE.AGEForms.AGEButton
    Friend WithEvents cmdReport As AGE.AGEForms.AGEButton
    Friend WithEvents cmdPesquisar As AGE.AGEForms.AGEButton
    Friend WithEvents cmdRecibo As AGE.AGEForms.AGEButton
    Friend WithEvents cmdImprimir As AGE.AGEForms.AGEButton
    Friend WithEvents cmdOrigem As AGE.AGEForms.AGEButton
End Class
